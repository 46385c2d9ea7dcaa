' TracksManager is the client end of a remoting link to a RemoteTracksManager at a URL. It
' connects on construction and registers itself as a callback handler, which lets the server push
' TrackAdded. It reports Online, Offline or Disposed through StatusChanged. Refresh either checks
' the live connection or tries to make one, and a RemotingException or SocketException drops the
' proxy and sets Offline. TrackProvider is the publishing side: it keeps property values locally
' and pushes each change to its remote track while online.
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Messaging
Imports System.Net.Sockets

Public Class TracksManager
  Inherits MarshalByRefObject
  Implements IDisposable, IRefreshable, IRemoteTracksManagerHandler

  Private _remote As RemoteTracksManager = Nothing
  ''' <summary>
  ''' The server's DomainIdentifier, recorded at connect time; a different value later means the
  ''' proxy now reaches a different server instance.
  ''' </summary>
  Private _remoteSessionId As Guid = Guid.Empty

  Friend Sub New(ByVal url As String)
    _url = url
    ' Status starts as Offline and _remote as Nothing, so this first Refresh takes the connect
    ' branch.
    Refresh()
    TrackingServices.Register(Me)
  End Sub

#Region "Implements IRefreshable"
  Private Sub Refresh() Implements IRefreshable.Refresh
    If Status <> TrackStatus.Disposed Then
      If _remote IsNot Nothing Then
        Try
          ' Reading the identifier is a round trip, so it also detects a dead connection; a
          ' mismatch is thrown as a RemotingException and handled like a lost connection.
          Dim remoteSessionId As Guid = _remote.DomainIdentifier
          If Not Object.Equals(_remoteSessionId, remoteSessionId) Then
            Throw New RemotingException
          End If
          ' Success leaves Status unchanged; only a failure moves it to Offline, after which the
          ' next Refresh tries to connect again.
          _remote.Echo(SessionId)
        Catch ex As Exception When TypeOf ex Is RemotingException OrElse
                                   TypeOf ex Is SocketException
          _remote = Nothing
          SetStatus(TrackStatus.Offline)
        End Try
      Else
        Try
          ' GetObject only builds a proxy; reading DomainIdentifier is the step that actually
          ' contacts the URL.
          Dim remote As RemoteTracksManager = CType(Activator.GetObject(GetType(RemoteTracksManager), Url), RemoteTracksManager)
          _remoteSessionId = remote.DomainIdentifier
          _remote = remote
          ' Registers this MarshalByRefObject so the server can call HandleTrackAdded and Echo
          ' back on it.
          _remote.RegisterHandler(Me)
          SetStatus(TrackStatus.Online)
        Catch ex As Exception When TypeOf ex Is RemotingException OrElse
                                   TypeOf ex Is SocketException
          _remote = Nothing
          SetStatus(TrackStatus.Offline)
        End Try
      End If
    End If
  End Sub
#End Region
#Region "Implements IRemoteTracksManagerHandler"
  <OneWay()> _
  Public Sub HandleTrackAdded(ByVal e As TrackAddedEventArgs) Implements IRemoteTracksManagerHandler.HandleTrackAdded
    OnTrackAdded(e)
  End Sub
  Public Event TrackAdded As TrackAddedHandler
  Protected Overridable Sub OnTrackAdded(ByVal e As TrackAddedEventArgs)
    RaiseEvent TrackAdded(Me, e)
  End Sub
#End Region

#Region "Implements ITracksProvider"
  Private _url As String
  Public ReadOnly Property Url As String
    Get
      Return _url
    End Get
  End Property

  Public Function CreateProvider(ByVal name As String, ByVal category As String, ByVal defaultValues As System.Collections.Hashtable) As ITrackProvider
    Return New TrackProvider(_url, name, category, defaultValues)
  End Function
#End Region

#Region "Provider Listeners"
  Public Function GetListeners() As ITrackListener()
    ' A local copy, so a Refresh that clears _remote between the check and the call does not
    ' affect this call.
    Dim remote As RemoteTracksManager = _remote
    If Status = TrackStatus.Online AndAlso remote IsNot Nothing Then
      Dim idarr As Guid() = remote.GetTrackIDs()
      Dim list As ITrackListener() = CType(Array.CreateInstance(GetType(ITrackListener), idarr.Length), ITrackListener())
      For i As Integer = 0 To idarr.Length - 1
        ' Each call builds new TrackListener objects, so two calls give distinct objects for the
        ' same ID.
        list(i) = New TrackListener(Url, idarr(i))
      Next
      Return list
    End If
    ' When offline or not connected, the result is an empty array rather than Nothing.
    Return New ITrackListener() {}
  End Function

  Public Function GetListenerByID(ByVal id As Guid) As ITrackListener
    Return New TrackListener(Url, id)
  End Function
#End Region

#Region "Connection Status"
  Private _status As TrackStatus = TrackStatus.Offline
  Public Event StatusChanged As EventHandler
  Private Sub SetStatus(ByVal value As TrackStatus)
    ' StatusChanged is raised only on an actual change, so repeated failures while Offline raise
    ' nothing.
    If _status <> value Then
      _status = value
      OnStatusChanged()
    End If
  End Sub
  Protected Overridable Sub OnStatusChanged()
    RaiseEvent StatusChanged(Me, EventArgs.Empty)
  End Sub
  Public ReadOnly Property Status As TrackStatus
    Get
      Return _status
    End Get
  End Property
#End Region

#Region "Implements IDisposable"
  Public Sub Dispose() Implements IDisposable.Dispose
    TrackingServices.Unregister(Me)
    Try
      Dim remote As RemoteTracksManager = _remote
      ' The server is told to drop this handler only while Online; remoting and socket failures
      ' here are ignored, so Dispose still sets Disposed, after which Refresh does nothing.
      If Status = TrackStatus.Online AndAlso remote IsNot Nothing Then
        remote.UnregisterHandler(SessionId)
      End If
    Catch ex As Exception When TypeOf ex Is RemotingException OrElse
                               TypeOf ex Is SocketException
    End Try
    SetStatus(TrackStatus.Disposed)
  End Sub
#End Region

#Region "Implements IRemoteTrackHandler"
  ''' <summary>
  ''' A new GUID for each manager, passed to the server with Echo and UnregisterHandler to identify
  ''' this handler.
  ''' </summary>
  Private _sessionId As Guid = Guid.NewGuid()
  Public ReadOnly Property SessionId As Guid Implements IRemoteTracksManagerHandler.SessionId
    Get
      Return _sessionId
    End Get
  End Property
#End Region

  ''' <summary>
  ''' Empty: a call that returns without error shows that the callback path works.
  ''' </summary>
  Public Sub Echo() Implements IRemoteTracksManagerHandler.Echo
  End Sub

End Class

#Region "Class TrackProvider"
Public Class TrackProvider
  Inherits LocalTrack
  Implements ITrackProvider

  Private _initializing As Boolean
  Public Sub New(ByVal url As String, ByVal name As String,
                 ByVal category As String, ByVal defaultValues As Hashtable)
    MyBase.New(url, Guid.NewGuid, TrackStatus.Offline)
    ' While this is set, CreateRemote skips looking up an existing track and creates one from the
    ' name, category and values set just below.
    _initializing = True
    Me.Name = name
    Me.Category = category
    If defaultValues IsNot Nothing Then
      For Each elm As DictionaryEntry In defaultValues
        Me.Properties(elm.Key) = elm.Value
      Next
    End If
    Me.Refresh()
    _initializing = False
  End Sub

  Protected Overrides Function CreateRemote() As RemoteTrack
    Dim remoteTrack As RemoteTrack = Nothing
    Dim manager As RemoteTracksManager = CType(Activator.GetObject(GetType(RemoteTracksManager), Me.Url), RemoteTracksManager)
    ' After construction the track may already exist on the server under this ID, so every local
    ' value is written onto it.
    If Not _initializing Then
      remoteTrack = manager.FindTrack(Me.ID)
      If remoteTrack IsNot Nothing Then
        For Each item As DictionaryEntry In Me.Properties
          remoteTrack(CStr(item.Key)) = item.Value
        Next
      End If
    End If
    If remoteTrack Is Nothing Then
      ' A plain copy of the values: Mono cannot serialize the synchronized Hashtable itself.
      remoteTrack = manager.CreateTrack(Me.ID, Me.Name, Me.Category, New Hashtable(Me.Properties))
    End If
    Return remoteTrack
  End Function

#Region "Implements ITrack"
  Private ReadOnly Property ITrackObject_Category As String Implements ITrackObject.Category
    Get
      Return Me.Category
    End Get
  End Property
  Private ReadOnly Property ITrackObject_ID As System.Guid Implements ITrackObject.ID
    Get
      Return Me.ID
    End Get
  End Property
  Private ReadOnly Property ITrackObject_Name As String Implements ITrackObject.Name
    Get
      Return Me.Name
    End Get
  End Property
  Private ReadOnly Property ITrackObject_Status As TrackStatus Implements ITrackObject.Status
    Get
      Return Me.Status
    End Get
  End Property
  Default Public Property Item(ByVal propertyName As String) As Object
    Get
      Return Me.Properties(propertyName)
    End Get
    Set(ByVal Value As Object)
      ' An unchanged value causes no remote call.
      If Not Object.Equals(Me.Properties(propertyName), Value) Then
        Me.Properties(propertyName) = Value
        Dim currentRemote As RemoteTrack = Me.Remote
        If Me.Status = TrackStatus.Online AndAlso Not currentRemote Is Nothing Then
          Try
            ' If this fails, the value is still kept in Properties, which CreateRemote copies in
            ' full to a remote track.
            currentRemote(propertyName) = Value
          Catch ex As Exception When TypeOf ex Is RemotingException OrElse
                                     TypeOf ex Is SocketException
            Remote = Nothing
            Status = TrackStatus.Offline
          End Try
        End If
      End If
    End Set
  End Property
#End Region

  Protected Overrides Sub EchoRemote()
    Remote.Echo()
  End Sub
End Class
#End Region
