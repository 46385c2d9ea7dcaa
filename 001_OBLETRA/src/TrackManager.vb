''' <summary>
''' Keeps a registry of tracks keyed by their Guid, creating them through CreateProvider and handing
''' them out to remote clients as read-only listeners. Each created track is subscribed to so that
''' its disposal removes it from the registry. TrackAdded announces the new ID to every subscriber
''' on its own thread-pool work item, dropping subscribers that throw. Registry access is guarded by
''' a lock shared across all manager instances.
''' </summary>
Public Class TrackManager
    Inherits System.MarshalByRefObject

    Private _trackes As New Hashtable

    Private Shared _syncLockObj As New Object
    Private Shared _delegateSyncRoot As New Object

    Public Function CreateProvider(name As String, kind As String,
                                   Optional minValue As Integer = 0,
                                   Optional maxValue As Integer = 100,
                                   Optional value As Integer = 0,
                                   Optional status As String = "",
                                   Optional uri As String = "") As ITrackProvider
        Dim track As New Track(name, kind, minValue, maxValue, value)
        ' The new track has no subscribers yet, so the status and URI assignments raise no
        ' notifications to anyone.
        track.Status = status
        track.Uri = uri

        SyncLock _syncLockObj
            ' Subscribing before the table insert, both under the lock, means a track in the table
            ' is wired for removal.
            AddHandler track.Disposed, AddressOf ProviderDisposed
            _trackes.Add(track.ID, track)
        End SyncLock

        ' Raised after the lock is released and after the track is in the table, so a subscriber
        ' calling GetListenerByID with this ID at that moment finds it.
        OnTrackAdded(track.ID)
        Return track
    End Function

    Private Sub ProviderDisposed(ByVal sender As Object, ByVal e As EventArgs)
        SyncLock _syncLockObj
            ' Removing an absent key does nothing, so a repeated Dispose causes no error here.
            _trackes.Remove(CType(sender, Track).ID)
        End SyncLock
    End Sub

    Public Function Echo() As String
        Return "echo"
    End Function

    ' Define the event.
    Delegate Sub TrackDelegate(ByVal sender As Object, ByVal id As Guid)
    Event TrackAdded As TrackDelegate

    Private Sub OnTrackAdded(id As Guid)
        If Not TrackAddedEvent Is Nothing Then
            Dim invocations() As [Delegate]
            SyncLock _delegateSyncRoot
                invocations = TrackAddedEvent.GetInvocationList()
            End SyncLock
            For Each invocation As TrackDelegate In invocations
                Dim info As New TrackAddedEventInfo
                info.ID = id
                info.Invocation = invocation

                ' Create a thread for each invocation.
                System.Threading.ThreadPool.QueueUserWorkItem(AddressOf InvokeTrackAddedEvent, info)
            Next
        End If
    End Sub

    Private Structure TrackAddedEventInfo
        Public Invocation As TrackDelegate
        Public ID As Guid
    End Structure

    Private Sub InvokeTrackAddedEvent(ByVal data As Object)
        Dim _data As TrackAddedEventInfo = CType(data, TrackAddedEventInfo)
        Try
            ' This call will block until the invocation
            ' returns or throws an exception.
            _data.Invocation.Invoke(Me, _data.ID)
        Catch
            ' If the invocation throws an exception,
            'manually delete the handler from the event.
            ' This keeps the handler from being called next time.
            SyncLock _delegateSyncRoot
                RemoveHandler TrackAdded, _data.Invocation
            End SyncLock
        End Try
    End Sub

    Public Function GetListeners() As ITrackListener()
        SyncLock _syncLockObj
            Dim listenerArray As New ArrayList(_trackes.Count)
            For Each track As Track In _trackes.Values
                listenerArray.Add(track)
            Next
            ' Copies into an array typed as ITrackListener; an empty registry gives an empty
            ' array.
            Return listenerArray.ToArray(GetType(ITrackListener))
        End SyncLock
    End Function

    Public Function GetListenerByID(id As Guid) As ITrackListener
        SyncLock _syncLockObj
            ' An unknown ID yields Nothing rather than an exception.
            Return _trackes(id)
        End SyncLock
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Dim lease As System.Runtime.Remoting.Lifetime.ILease = MyBase.InitializeLifetimeService()
        If lease.CurrentState = System.Runtime.Remoting.Lifetime.LeaseState.Initial Then
            ' A zero initial lease time gives the remoted manager an unlimited lifetime.
            lease.InitialLeaseTime = TimeSpan.Zero
        End If
        Return lease
    End Function
End Class
