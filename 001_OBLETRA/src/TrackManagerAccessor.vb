''' <summary>
''' Returns a remoting proxy to a TrackManager at the given URL, or at the trackManagerUri
''' application setting when the URL is empty or Nothing.
''' </summary>
Public Class TrackManagerAccessor

    Private Shared _manager As TrackManager
    Public Shared ReadOnly Property Manager(Optional url As String = "") As TrackManager
        Get
            If url Is Nothing OrElse url Is String.Empty Then
                url = System.Configuration.ConfigurationManager.AppSettings("trackManagerUri")
            End If
            Return Activator.GetObject(GetType(TrackManager), url)
        End Get
    End Property
End Class
