''' <summary>
''' Represents a remotable tracked item whose provider side can change Value and Status while its
''' listener side reads them, along with its identity, range, start time, duration and URI. Changing
''' Value raises Changed, changing Status raises StatusChanged and Dispose raises Disposed. Each of
''' these is dispatched by queuing every attached handler as a separate thread-pool work item, so
''' the caller returns before handlers run and handlers may run concurrently in any order. A handler
''' that throws is unsubscribed from the event it failed on, and the remoting lease is lengthened so
''' clients can hold the object for days.
''' </summary>
Class Track
    Inherits System.MarshalByRefObject

    Implements OBLETRA.ITrackProvider, OBLETRA.ITrackListener, System.IDisposable

#Region " Auxiliary Definitions "
    ''' <summary>
    ''' Pairs one single-target handler with the name of its event so the pool callback knows which
    ''' event to unsubscribe it from on failure.
    ''' </summary>
    Private Structure InvocationInfo
        Public invocation As EventHandler
        Public EventName As String
    End Structure

    ''' <summary>
    ''' Shared by every Track instance, so all tracks serialize their invocation-list snapshots and
    ''' handler removals on one lock.
    ''' </summary>
    Private Shared _eventSyncRoot As New Object
#End Region

    Public Event Changed As EventHandler Implements OBLETRA.ITrackListener.Changed

    ''' <summary>
    ''' Status and Uri are not set here and stay Nothing until assigned; Duration starts at zero.
    ''' </summary>
    Public Sub New(name As String, category As String, minValue As Integer, maxValue As Integer, value As Integer)
        _name = name
        _category = category
        _minValue = minValue
        _maxValue = maxValue
        _value = value
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Dim lease As System.Runtime.Remoting.Lifetime.ILease = MyBase.InitializeLifetimeService()
        ' Only a lease still in its initial state may be reconfigured: it lives two days before
        ' its first renewal, and each call extends it to at least one day.
        If lease.CurrentState = System.Runtime.Remoting.Lifetime.LeaseState.Initial Then
            lease.InitialLeaseTime = System.TimeSpan.FromDays(2)
            lease.RenewOnCallTime = TimeSpan.FromDays(1)
        End If
        Return lease
    End Function

    Private _id As Guid = Guid.NewGuid()
    Public ReadOnly Property ID As Guid Implements ITrackListener.ID
        Get
            Return _id
        End Get
    End Property

    Private _name As String
    Public ReadOnly Property Name As String Implements ITrackListener.Name
        Get
            Return _name
        End Get
    End Property

    Private _category As String
    Public ReadOnly Property Kind As String Implements ITrackListener.Category
        Get
            Return _category
        End Get
    End Property

    Private _minValue As Integer
    Public ReadOnly Property MinValue As Integer Implements ITrackListener.MinValue
        Get
            Return _minValue
        End Get
    End Property

    Private _maxValue As Integer
    Public ReadOnly Property MaxValue As Integer Implements ITrackListener.MaxValue
        Get
            Return _maxValue
        End Get
    End Property

    Private _value As Integer
    Public Property Value As Integer Implements OBLETRA.ITrackProvider.Value
        Get
            Return _value
        End Get
        Set(ByVal Value As Integer)
            If Not [Object].Equals(_value, Value) Then
                _value = Value
                OnChanged()
            End If
        End Set
    End Property

    Private ReadOnly Property Value1 As Integer Implements ITrackListener.Value
        Get
            Return _value
        End Get
    End Property

    ''' <summary>
    ''' Captured from the local clock when the instance is created, not when it is first used.
    ''' </summary>
    Private _startTime As DateTime = DateTime.Now
    Public Property StartTime As DateTime
        Get
            Return _startTime
        End Get
        Set(ByVal Value As DateTime)
            If Not [Object].Equals(_startTime, Value) Then
                _startTime = Value
            End If
        End Set
    End Property

    Private ReadOnly Property StartTime1 As DateTime Implements ITrackListener.StartTime
        Get
            Return _startTime
        End Get
    End Property

    Private _duration As TimeSpan
    Public Property Duration As TimeSpan
        Get
            Return _duration
        End Get
        Set(ByVal Value As TimeSpan)
            If Not [Object].Equals(_duration, Value) Then
                _duration = Value
            End If
        End Set
    End Property

    Private ReadOnly Property Duration1 As TimeSpan Implements ITrackListener.Duration
        Get
            Return _duration
        End Get
    End Property

    Private _status As String
    Public Property Status As String
        Get
            Return _status
        End Get
        Set(ByVal Value As String)
            ' Nothing and an empty string are distinct here, so changing Status from Nothing to ""
            ' counts as a change and raises StatusChanged.
            If Not [Object].Equals(_status, Value) Then
                _status = Value
                OnStatusChanged()
            End If
        End Set
    End Property

    Private ReadOnly Property Status1 As String Implements ITrackListener.Status
        Get
            Return _status
        End Get
    End Property

    Private _uri As String
    Public Property Uri As String
        Get
            Return _uri
        End Get
        Set(ByVal Value As String)
            If Not [Object].Equals(_uri, Value) Then
                _uri = Value
            End If
        End Set
    End Property

    Private ReadOnly Property Uri1 As String Implements ITrackListener.Uri
        Get
            Return _uri
        End Get
    End Property

    Private Sub RaiseEventInThreadPool(ByVal handler As EventHandler,
                                       ByVal eventName As String)
        ' The handler argument is the event's backing delegate, which is Nothing when no one has
        ' subscribed; in that case nothing is queued.
        If Not handler Is Nothing Then
            Dim invocations() As [Delegate]
            SyncLock _eventSyncRoot
                ' Snapshot the subscriber list so later subscriptions or removals do not affect
                ' this dispatch.
                invocations = handler.GetInvocationList()
            End SyncLock

            ' Each entry is a single-target delegate, which lets a failing subscriber be removed
            ' on its own.
            For Each invocation As EventHandler In invocations
                Dim info As New InvocationInfo
                info.invocation = invocation
                info.EventName = eventName

                ' Create a thread for each invocation.
                System.Threading.ThreadPool.QueueUserWorkItem(AddressOf InvokeEvent, info)
            Next
        End If
    End Sub

    Private Sub InvokeEvent(ByVal data As Object)
        ' Runs on a pool thread; Me is the sender every handler receives.
        Dim _data As InvocationInfo = CType(data, InvocationInfo)
        Try
            ' This call will block until the invocation
            ' returns or throws an exception.
            _data.invocation.Invoke(Me, EventArgs.Empty)
        Catch
            ' If the invocation throws an exception,
            'manually delete the handler from the event.
            ' This keeps the handler from being called next time.
            SyncLock _eventSyncRoot
                ' The name must match one of these cases exactly; an unrecognized name leaves the
                ' failing handler subscribed.
                Select Case _data.EventName
                    Case "Changed"
                        RemoveHandler Changed, _data.invocation
                    Case "Disposed"
                        RemoveHandler Disposed, _data.invocation
                    Case "StatusChanged"
                        RemoveHandler StatusChanged, _data.invocation
                End Select
            End SyncLock
        End Try
    End Sub

    Protected Overridable Sub OnChanged()
        RaiseEventInThreadPool(ChangedEvent, "Changed")
    End Sub

    Public Event Disposed As EventHandler Implements OBLETRA.ITrackListener.Disposed

    Protected Overridable Sub OnDisposed()
        RaiseEventInThreadPool(DisposedEvent, "Disposed")
    End Sub

    Public Event StatusChanged As EventHandler Implements OBLETRA.ITrackListener.StatusChanged

    Protected Overridable Sub OnStatusChanged()
        RaiseEventInThreadPool(StatusChangedEvent, "StatusChanged")
    End Sub


    ''' <summary>
    ''' Disposed handlers, such as a manager dropping this track, run later on pool threads, so the
    ''' track may still be registered when Dispose returns.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        OnDisposed()
    End Sub
End Class
