' Keeps a shared table of remote tracks keyed by Guid and a table of client handlers keyed by
' session Guid, and tells every registered handler when a track is created. CreateTrack, FindTrack
' and ProviderDisposed guard the track table with one Mutex and a five-second wait, and do nothing
' if the wait times out. Track-added notices are queued on the thread pool after the lock is
' released. Refresh prunes tracks that this domain no longer references and whose lease has
' expired.
Imports System
Imports System.Threading
Imports System.Timers
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Channels
Imports System.Collections
Imports System.Reflection.Emit


Public Class RemoteTracksManager
    Inherits MarshalByRefObject
    Implements IRefreshable


    ''' <summary>
    ''' Milliseconds each locked method waits for trackMgrLock before giving up.
    ''' </summary>
    Private TRACK_MANAGER_LOCK_WAIT_TIMEOUT As Integer = 5000

    Private trackMgrLock As Mutex

    ''' <summary>
    ''' Maps a track ID to its RemoteTrack. _tracksIds holds the same IDs in creation order for
    ''' GetTrackIDs, and _handlers maps a session Guid to its client handler.
    ''' </summary>
    Private _tracks As Hashtable = Hashtable.Synchronized(New Hashtable)
    Private _tracksIds As ArrayList = ArrayList.Synchronized(New ArrayList)
    Private _handlers As Hashtable = Hashtable.Synchronized(New Hashtable)

    Public Sub New()
        trackMgrLock = New Mutex(False)
        TrackingServices.Register(Me)
    End Sub

    Private Sub Refresh() Implements IRefreshable.Refresh
        Try
            Dim entry As DictionaryEntry
            ' Loops over a copy so entries can be removed from _tracks during the loop. A track is
            ' dropped only when no local reference remains and its lease has expired. Any
            ' exception is written to the console and ends the pass.
            For Each entry In New Hashtable(_tracks)
                Dim track As RemoteTrack = DirectCast(entry.Value, RemoteTrack)
                If track.ThisDomainRefCount = 0 Then
                    Dim lease As System.Runtime.Remoting.Lifetime.ILease = CType(track.GetLifetimeService(), System.Runtime.Remoting.Lifetime.ILease)
                    If lease.CurrentState = System.Runtime.Remoting.Lifetime.LeaseState.Expired Then
                        _tracks.Remove(entry.Key)
                        _tracksIds.Remove(entry.Key)
                    End If
                End If
            Next
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    Public Function CreateTrack(ByVal id As Guid, ByVal name As String, ByVal category As String, ByVal values As Hashtable) As RemoteTrack
        Dim newTrack As RemoteTrack = Nothing
        ' On a timeout, newTrack stays Nothing, so no event is raised and Nothing is returned. A
        ' duplicate ID makes Hashtable.Add throw, and the Finally still releases the mutex.
        If trackMgrLock.WaitOne(TRACK_MANAGER_LOCK_WAIT_TIMEOUT, False) Then
            Try
                newTrack = New RemoteTrack(id, name, category, values)
                _tracks.Add(newTrack.ID, newTrack)
                _tracksIds.Add(newTrack.ID)
            Finally
                trackMgrLock.ReleaseMutex()
            End Try
        End If
        If Not (newTrack Is Nothing) Then
            OnTrackAdded(New TrackAddedEventArgs(newTrack.ID, newTrack.Name, newTrack.Category))
        End If
        Return newTrack
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown ID, because the Hashtable indexer yields Nothing for a
    ''' missing key. It also returns Nothing when the lock cannot be taken in time.
    ''' </summary>
    Public Function FindTrack(ByVal id As Guid) As RemoteTrack
        Dim track As RemoteTrack
        If trackMgrLock.WaitOne(TRACK_MANAGER_LOCK_WAIT_TIMEOUT, False) Then
            Try
                track = DirectCast(_tracks(id), RemoteTrack)
            Finally
                trackMgrLock.ReleaseMutex()
            End Try
        Else
            track = Nothing
        End If
        Return track
    End Function

    Private Sub ProviderDisposed(ByVal sender As Object, ByVal e As EventArgs)
        If trackMgrLock.WaitOne(TRACK_MANAGER_LOCK_WAIT_TIMEOUT, False) Then
            Try
                _tracks.Remove(CType(sender, RemoteTrack).ID)
            Finally
                trackMgrLock.ReleaseMutex()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Lets a client check its connection. An unknown session raises a RemotingException; otherwise
    ''' the call is passed to that session's handler, and any exception it throws reaches the
    ''' caller.
    ''' </summary>
    Public Sub Echo(ByVal sessionId As Guid)
        Dim handler As IRemoteTracksManagerHandler = DirectCast(_handlers(sessionId), IRemoteTracksManagerHandler)
        If Not (handler Is Nothing) Then
            Try
                handler.Echo()
            Catch ex As RemotingException
                Throw ex
            Catch ex As Exception
                Throw ex
            End Try
        Else
            Throw New System.Runtime.Remoting.RemotingException("Handler has been disconnected")
        End If
    End Sub

    ''' <summary>
    ''' A session that is already registered keeps its first handler, and the new one is ignored.
    ''' </summary>
    Public Sub RegisterHandler(ByVal handler As IRemoteTracksManagerHandler)
        If Not _handlers.ContainsKey(handler.SessionId) Then
            _handlers.Add(handler.SessionId, handler)
        End If
    End Sub

    Public Sub UnregisterHandler(ByVal sessionId As Guid)
        If _handlers.ContainsKey(sessionId) Then
            _handlers.Remove(sessionId)
        End If
    End Sub

    Private Sub OnTrackAdded(ByVal e As TrackAddedEventArgs)
        Dim item As DictionaryEntry
        ' Copies the handler table so handlers can be unregistered while notices are queued. Each
        ' handler gets its own work item, so one unreachable client does not delay the others.
        For Each item In New ArrayList(_handlers)
            Dim data As New TrackAddedData
            data.SessionId = CType(item.Key, Guid)
            data.Args = e
            data.Handler = DirectCast(item.Value, IRemoteTracksManagerHandler)
            ThreadPool.QueueUserWorkItem(AddressOf InvokeTrackAddedEvent, data)
        Next
    End Sub

    ''' <summary>
    ''' Bundles everything one work item needs, because QueueUserWorkItem passes a single state
    ''' object.
    ''' </summary>
    Private Structure TrackAddedData
        Public SessionId As Guid
        Public Handler As IRemoteTracksManagerHandler
        Public Args As TrackAddedEventArgs
    End Structure

    Private Sub InvokeTrackAddedEvent(ByVal obj As Object)
        Dim data As TrackAddedData = CType(obj, TrackAddedData)
        Try
            data.Handler.HandleTrackAdded(data.Args)
        Catch ex As Exception When TypeOf ex Is System.Runtime.Remoting.RemotingException OrElse TypeOf ex Is System.Net.Sockets.SocketException
            UnregisterHandler(data.SessionId)
        End Try
    End Sub

    Public Function GetTrackIDs() As Guid()
        Return DirectCast(_tracksIds.ToArray(GetType(Guid)), Guid())
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Dim lease As System.Runtime.Remoting.Lifetime.ILease = DirectCast(MyBase.InitializeLifetimeService(), System.Runtime.Remoting.Lifetime.ILease)
        If lease.CurrentState = System.Runtime.Remoting.Lifetime.LeaseState.Initial Then
            ' A zero initial lease time gives the manager an unlimited lifetime, so its lease
            ' never expires.
            lease.InitialLeaseTime = TimeSpan.Zero
        End If
        Return lease
    End Function

    Public ReadOnly Property DomainIdentifier() As Guid
        Get
            Return TrackingServices.DomainIdentifier
        End Get
    End Property
End Class
