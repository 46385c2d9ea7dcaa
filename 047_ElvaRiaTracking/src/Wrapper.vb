' Links a client-side track to its counterpart held by a RemoteTracksManager, and formats TimeSpan
' values for display. TrackListener builds on LocalTrack and finds the remote track by URL and ID.
' When the track comes online, it copies the name, category and properties, then registers itself
' so later changes are pushed through HandleChanged. Every change that alters a stored value
' raises Changed, which TrackListView uses to refresh cells. TimeSpanFormatter renders a TimeSpan
' as hours, minutes and seconds.
Imports System
Imports System.Timers
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Channels
Imports System.Reflection.Emit
Imports System.ComponentModel

#Region " Classes "

Friend Class TrackListener
    Inherits LocalTrack
    Implements ITrackListener, IRemoteTrackHandler

    ''' <summary>
    ''' A fresh ID for each listener instance, used to register with the remote track and later to
    ''' unregister.
    ''' </summary>
    Private _sessionId As Guid = Guid.NewGuid

    Public Event Changed As TrackChangedHandler Implements ITrackListener.Changed

    Public Sub New(ByVal url As String, ByVal id As Guid)
        MyBase.New(url, id, TrackStatus.Null)
        Refresh()
    End Sub

    Private Sub SetProperty(ByVal propertyName As String, ByVal value As Object)
        ' The old value is captured before it is overwritten, so the event can report both. An
        ' equal value raises nothing.
        If Not Object.Equals(Properties(propertyName), value) Then
            Dim e As New TrackChangedEventArgs(propertyName, value, Properties(propertyName))
            Properties(propertyName) = value
            RaiseEvent Changed(Me, e)
        End If
    End Sub

    Protected Overrides Function CreateRemote() As RemoteTrack
        Dim remoteManager As RemoteTracksManager = DirectCast(Activator.GetObject(GetType(RemoteTracksManager), Url), RemoteTracksManager)
        ' Returns Nothing when the manager does not know the ID or its lock wait times out.
        Return remoteManager.FindTrack(ID)
    End Function

    Protected Overrides Sub OnStatusChanged()
        ' Copies name and category only if they are not already set. It then pulls in every remote
        ' property, raising Changed for each differing value, before registering for pushed
        ' changes.
        If Status = TrackStatus.Online Then
            If Name Is Nothing Then Name = Remote.Name
            If Category Is Nothing Then Category = Remote.Category
            Dim propertyNames As String() = Remote.GetPropertyNames()
            Dim propertyName As String
            For Each propertyName In propertyNames
                SetProperty(propertyName, Remote(propertyName))
            Next
            Remote.RegisterHandler(Me)
        End If
        MyBase.OnStatusChanged()
    End Sub

    ''' <summary>
    ''' Because this is a one-way call, the remote sender does not wait for it. Changes that arrive
    ''' after disposal are ignored.
    ''' </summary>
    <OneWay()> Public Sub HandleChanged(ByVal e As TrackChangedEventArgs) Implements IRemoteTrackHandler.HandleChanged
        If Status <> TrackStatus.Disposed Then
            SetProperty(CType(e.PropertyName, String), e.NewValue)
        End If
    End Sub

    Default Public Overloads ReadOnly Property Item(ByVal propertyName As String) As Object Implements ITrackListener.Item
        Get
            ' Reads the local copy, so no remote call is made.
            Return MyBase.Properties(propertyName)
        End Get
    End Property

    Private ReadOnly Property ITrackObject_Category() As String Implements ITrackObject.Category
        Get
            Return Category
        End Get
    End Property

    Private ReadOnly Property ITrackObject_ID() As System.Guid Implements ITrackObject.ID
        Get
            Return ID
        End Get
    End Property

    Private ReadOnly Property ITrackObject_Name() As String Implements ITrackObject.Name
        Get
            Return Name
        End Get
    End Property

    Private ReadOnly Property ITrackObject_Status() As TrackStatus Implements ITrackObject.Status
        Get
            Return Status
        End Get
    End Property

    Public ReadOnly Property SessionId() As System.Guid Implements ElvaRia.Tracking.IRemoteTrackHandler.SessionId
        Get
            Return _sessionId
        End Get
    End Property

    ''' <summary>
    ''' Tries to unregister only while online, and swallows any failure so local disposal still
    ''' runs.
    ''' </summary>
    Public Overrides Sub Dispose()
        If Status = TrackStatus.Online Then
            Try
                Remote.UnregisterHandler(SessionId)
            Catch
            End Try
        End If
        MyBase.Dispose()
    End Sub

    Protected Overrides Sub EchoRemote()
        Remote.Echo(SessionId)
    End Sub

    ''' <summary>
    ''' Has nothing to do, because returning normally is the whole reply to an echo.
    ''' </summary>
    Public Sub Echo() Implements IRemoteTrackHandler.Echo
    End Sub

End Class

Public Class TimeSpanFormatter
    Implements IFormatProvider, ICustomFormatter

    Public Function GetFormat(ByVal formatType As Type) As Object Implements System.IFormatProvider.GetFormat
        ' Returns itself only when asked for a custom formatter, which is how String.Format
        ' reaches Format below.
        If formatType Is GetType(ICustomFormatter) Then
            Return Me
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Ignores fmt and the provider argument, and drops days: 1 day, 2 h, 3 min, 4 s gives
    ''' "02:03:04". An argument that is not a TimeSpan fails the cast.
    ''' </summary>
    Public Function Format(ByVal fmt As String, ByVal arg As Object, ByVal formatProvider As System.IFormatProvider) As String Implements System.ICustomFormatter.Format
        Dim t As TimeSpan = CType(arg, TimeSpan)
        Return String.Format("{0:d2}:{1:d2}:{2:d2}", t.Hours, t.Minutes, t.Seconds)
    End Function
End Class

#End Region
