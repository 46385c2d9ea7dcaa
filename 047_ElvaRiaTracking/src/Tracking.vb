' Declares the shared contracts of the tracking client: track status values, listener, provider
' and remote-callback interfaces, and the delegates for track events. TracksSource is a designer
' component that owns one TracksManager at a time and relays its TrackAdded and StatusChanged
' events. It passes on only tracks whose category matches an optional regular expression. Controls
' bind to a TracksSource rather than to a manager, so reconnecting swaps the manager without
' rebinding them.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Runtime.Remoting.Messaging

#Region "Class TracksManagerAccessor"
Public Class TracksManagerAccessor
  ''' <summary>
  ''' A single shared instance; GetManager builds a new TracksManager on every call rather than
  ''' reusing one per URL.
  ''' </summary>
  Shared _default As New TracksManagerAccessor
  Public Shared ReadOnly Property [Default] As TracksManagerAccessor
    Get
      Return _default
    End Get
  End Property
  Public Function GetManager(ByVal url As String) As TracksManager
    Return New TracksManager(url)
  End Function
End Class
#End Region

Public Enum TrackStatus
  ''' <summary>
  ''' Null is what TracksSource reports while it has no manager; Disposed is set by
  ''' TracksManager.Dispose.
  ''' </summary>
  Null = 0
  Offline = 1
  Online = 2
  Disposed = 3
End Enum

Public Enum TrackListenerEventType
  Added = 0
  Removed = 1
  Changed = 2
End Enum

Public Interface ITrackObject
  ReadOnly Property ID As Guid
  ReadOnly Property Name As String
  ReadOnly Property Category As String
  ReadOnly Property Status As TrackStatus
End Interface
Public Interface ITrackListener
Inherits ITrackObject, IDisposable
  Default ReadOnly Property Item(ByVal propertyName As String) As Object
  Event Changed As TrackChangedHandler
End Interface

''' <summary>
''' The publishing side of a track (TracksManager.CreateProvider); its values are set through
''' TrackProvider's default Item.
''' </summary>
Public Interface ITrackProvider
Inherits ITrackObject
End Interface

Public Interface IRefreshable
  Sub Refresh()
End Interface

Public Interface ICommand
  Function Execute(ByVal trackListener As ITrackListener) As Object
End Interface

Public Interface IRemoteTrackHandler
  ReadOnly Property SessionId As Guid
  Sub Echo()
  Sub HandleChanged(ByVal e As TrackChangedEventArgs)
End Interface

Public Interface IRemoteTracksManagerHandler
  ReadOnly Property SessionId As Guid
  ''' <summary>
  ''' A one-way remoting call: the caller does not wait for the method to finish and receives no
  ''' exceptions from it.
  ''' </summary>
  <OneWay()> _
  Sub HandleTrackAdded(ByVal e As TrackAddedEventArgs)
  Sub Echo()
End Interface

Public Interface ITrackListViewEvaluator
  Function Eval(ByVal trackListener As ITrackListener) As String
End Interface

#Region "Class TracksSource"
Public Class TracksSource
  Inherits Component
#Region "Manager Reference"
  Private _manager As TracksManager
  <Browsable(False)> _
  Public ReadOnly Property Manager As TracksManager
    Get
      Return _manager
    End Get
  End Property
  Public Overridable Sub Connect(ByVal url As String)
    ' Disposing any previous manager first keeps one manager and one set of handlers per source;
    ' StatusChanged is then raised so bound controls can load the new manager's tracks if it
    ' connected.
    Disconnect()
    _manager = TracksManagerAccessor.Default.GetManager(url)
    AddHandler Manager.TrackAdded, AddressOf ManagerTrackAdded
    AddHandler Manager.StatusChanged, AddressOf ManagerStatusChanged
    OnStatusChanged()
  End Sub
  Public Overridable Sub Disconnect()
    If _manager IsNot Nothing Then
      RemoveHandler Manager.TrackAdded, AddressOf ManagerTrackAdded
      RemoveHandler Manager.StatusChanged, AddressOf ManagerStatusChanged
      _manager.Dispose()
      _manager = Nothing
      ' Raised only when a manager existed, so bound controls then see Status Null and clear their
      ' tracks.
      OnStatusChanged()
    End If
  End Sub
#End Region
#Region "Handle Events in Manager"
  Public Function GetTrackListeners() As ITrackListener()
    Dim list As ITrackListener() = Manager.GetListeners()
    If _filter Is Nothing Then
      Return list
    Else
      Dim coll As New ArrayList(list.Length)
      For Each track As ITrackListener In list
        ' IsMatch finds the pattern anywhere in the category: the filter "Net" matches both
        ' "Network" and "SubNet" unless it is anchored as "^Net".
        If _filter.IsMatch(track.Category) Then
          coll.Add(track)
        End If
      Next
      Return CType(coll.ToArray(GetType(ITrackListener)), ITrackListener())
    End If
  End Function
  Private Sub ManagerTrackAdded(ByVal sender As Object, ByVal e As TrackAddedEventArgs)
    ' New tracks pass the same category filter as GetTrackListeners, so the event and the full
    ' list agree.
    If _filter Is Nothing OrElse _filter.IsMatch(e.Category) Then
      OnTrackAdded(e)
    End If
  End Sub
  Public Event TrackAdded(ByVal sender As Object, ByVal e As TrackAddedEventArgs)
  Protected Overridable Sub OnTrackAdded(ByVal e As TrackAddedEventArgs)
    RaiseEvent TrackAdded(Me, e)
  End Sub
#End Region
#Region "Manager Status"
  Public Event StatusChanged As EventHandler
  Protected Overridable Sub OnStatusChanged()
    RaiseEvent StatusChanged(Me, EventArgs.Empty)
  End Sub
  Private Sub ManagerStatusChanged(ByVal sender As Object, ByVal e As EventArgs)
    OnStatusChanged()
  End Sub
  <Browsable(False)> _
  Public ReadOnly Property Status As TrackStatus
    Get
      ' Without a manager the status is Null, which TrackTraceBox treats as the signal to clear.
      If _manager IsNot Nothing Then
        Return _manager.Status
      Else
        Return TrackStatus.Null
      End If
    End Get
  End Property
#End Region
#Region "Filter Regex"
  Private _filter As Regex
  <DefaultValue("")> _
  Public Property Filter As String
    Get
      If _filter IsNot Nothing Then
        Return _filter.ToString()
      End If
      Return String.Empty
    End Get
    Set(ByVal Value As String)
      If Value Is Nothing OrElse Value.Trim() Is String.Empty Then
        _filter = Nothing
      Else
        ' An invalid pattern makes the Regex constructor throw, leaving the previous filter in
        ' place.
        _filter = New Regex(Value)
      End If
    End Set
  End Property
#End Region
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      ' Disconnect disposes the manager, so disposing the component also ends its registration
      ' with the server.
      Disconnect()
    End If
    MyBase.Dispose(disposing)
  End Sub

End Class
#End Region

#Region "Class TracksSourceConverter"
Public Class TracksSourceConverter
  Inherits ReferenceConverter
  Public Sub New()
    ' Lets the designer offer the TracksSource components already in the container as values for
    ' TracksSource properties.
    MyBase.New(GetType(TracksSource))
  End Sub
End Class
#End Region

<Serializable()> _
Public Delegate Sub TrackAddedHandler(ByVal sender As Object, ByVal e As TrackAddedEventArgs)

<Serializable()> _
Public Delegate Sub TrackChangedHandler(ByVal sender As Object, ByVal e As TrackChangedEventArgs)

Public Delegate Sub TrackColumnEvalHandler(ByVal sender As Object, ByVal e As TrackColumnEvalArgs)
