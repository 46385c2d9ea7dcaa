''' <summary>
''' The download queue, in the order of the rows of the download list view. Callers lock it.
''' </summary>
Public Class ObjectDownloadList

    Private ReadOnly lstItems As New List(Of ObjectItemDownload)

    Public Sub Add(ByVal objItem As ObjectItemDownload)
        If objItem IsNot Nothing Then lstItems.Add(objItem)
    End Sub

    Public Sub Remove(ByVal objItem As ObjectItemDownload)
        lstItems.Remove(objItem)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return lstItems.Count
        End Get
    End Property

    ''' <summary>
    ''' The item at a position of the queue; Nothing past its end.
    ''' </summary>
    Public Function GetObject(ByVal index As Integer) As ObjectItemDownload
        If index < 0 OrElse index >= lstItems.Count Then Return Nothing
        Return lstItems(index)
    End Function
End Class
