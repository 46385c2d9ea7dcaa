Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Lifetime
Imports ElvaRia.Tracking
Imports Xunit

Namespace ElvaRiaTrackingTests

    ''' <summary>Providers and listeners in this process, the track registry in the TracksHost process.</summary>
    <Collection("ElvaRia tracks host")>
    Public Class RemoteTrackingTests

        Private Shared Function Provider(manager As TracksManager, name As String, values As Hashtable) As TrackProvider
            Return CType(manager.CreateProvider(name, "ElvaRiaOnline", values), TrackProvider)
        End Function

        <Fact>
        Public Sub ProviderValueReachesListenerInOtherProcess()
            Using host As New TracksHostScope(), manager = TracksManagerAccessor.Default.GetManager(TracksHostScope.Url)
                Assert.Equal(TrackStatus.Online, manager.Status)
                Dim added As New Concurrent.ConcurrentQueue(Of TrackAddedEventArgs)
                AddHandler manager.TrackAdded, Sub(s, e) added.Enqueue(e)

                Dim upload = Provider(manager, "Service", New Hashtable From {{"Progress", 0}})
                Assert.True(TracksHostScope.WaitUntil(Function() added.Count = 1))
                Dim first = added.Single()
                Assert.Equal(New Object() {upload.ID, "Service", "ElvaRiaOnline"}, New Object() {first.ID, first.Name, first.Category})

                Using listener = manager.GetListeners().Single()
                    Assert.Equal(New Object() {upload.ID, "Service", "ElvaRiaOnline", TrackStatus.Online, 0},
                                 New Object() {listener.ID, listener.Name, listener.Category, listener.Status, listener("progress")})
                    Dim changes As New Concurrent.ConcurrentQueue(Of TrackChangedEventArgs)
                    AddHandler listener.Changed, Sub(s, e) changes.Enqueue(e)

                    upload("Progress") = 40

                    Assert.True(TracksHostScope.WaitUntil(Function() changes.Count = 1))
                    Dim change = changes.Single()
                    Assert.Equal(New Object() {"Progress", 40, 0}, New Object() {change.PropertyName, change.NewValue, change.OldValue})
                End Using
                Using byId = manager.GetListenerByID(upload.ID)
                    Assert.Equal(40, byId("Progress"))
                End Using
                upload.Dispose()
            End Using
        End Sub

        <Fact>
        Public Sub UnchangedValueIsNotPushed()
            Using host As New TracksHostScope(), manager = TracksManagerAccessor.Default.GetManager(TracksHostScope.Url)
                Dim upload = Provider(manager, "Upload", New Hashtable From {{"Progress", 1}})
                Dim registry = CType(Activator.GetObject(GetType(RemoteTracksManager), TracksHostScope.Url), RemoteTracksManager)
                Dim remote = registry.FindTrack(upload.ID)
                remote("Progress") = 2

                upload("Progress") = 1
                Assert.Equal(2, remote("Progress"))
                upload("Progress") = 3
                Assert.Equal(3, remote("Progress"))
                upload.Dispose()
            End Using
        End Sub

        <Fact>
        Public Sub ServerGoneGoesOfflineAndBackOnlineWithProviderReattached()
            Using host As New TracksHostScope(), manager = TracksManagerAccessor.Default.GetManager(TracksHostScope.Url)
                Dim statuses As New Concurrent.ConcurrentQueue(Of TrackStatus)
                AddHandler manager.StatusChanged, Sub(s, e) statuses.Enqueue(manager.Status)
                Dim upload = Provider(manager, "Service", New Hashtable From {{"Message", "queued"}})
                upload("Message") = "uploading"

                host.StopHost()
                Assert.True(TracksHostScope.WaitUntil(Function() manager.Status = TrackStatus.Offline AndAlso upload.Status = TrackStatus.Offline))
                Assert.Empty(manager.GetListeners())

                host.StartHost()
                ' The manager's status changes before its StatusChanged handler runs: wait for the handler too.
                Assert.True(TracksHostScope.WaitUntil(Function() manager.Status = TrackStatus.Online AndAlso upload.Status = TrackStatus.Online AndAlso statuses.Count >= 2))
                Assert.Equal({TrackStatus.Offline, TrackStatus.Online}, statuses.ToArray())
                Using listener = manager.GetListeners().Single()
                    Assert.Equal(New Object() {upload.ID, "uploading"}, New Object() {listener.ID, listener("Message")})
                End Using
                upload.Dispose()
            End Using
        End Sub

        <Fact>
        Public Sub ManagerMadeAfterTheLastTrackWasDisposedStillReconnects()
            Using host As New TracksHostScope()
                TracksManagerAccessor.Default.GetManager(TracksHostScope.Url).Dispose()
                host.StopHost()
                Using manager = TracksManagerAccessor.Default.GetManager(TracksHostScope.Url)
                    Assert.Equal(TrackStatus.Offline, manager.Status)
                    host.StartHost()
                    Assert.True(TracksHostScope.WaitUntil(Function() manager.Status = TrackStatus.Online))
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub ConnectingTheSourceAgainDisposesItsPreviousManager()
            Using host As New TracksHostScope(), source As New TracksSource()
                source.Connect(TracksHostScope.Url)
                Dim previous = source.Manager
                source.Connect(TracksHostScope.Url)
                Assert.Equal(TrackStatus.Disposed, previous.Status)
                Assert.Equal(TrackStatus.Online, source.Status)
            End Using
        End Sub

        <Fact>
        Public Sub NoServerGivesOfflineAndNoListenersAndDisposedStays()
            TracksHostScope.StopTracking()
            TrackingServices.Stopping = False
            Using manager = TracksManagerAccessor.Default.GetManager("tcp://127.0.0.1:24702/RemoteTracksManager.rem")
                Assert.Equal(TrackStatus.Offline, manager.Status)
                Assert.Empty(manager.GetListeners())

                manager.Dispose()
                Assert.Equal(TrackStatus.Disposed, manager.Status)
                CType(manager, IRefreshable).Refresh()
                Assert.Equal(TrackStatus.Disposed, manager.Status)
            End Using
            TracksHostScope.StopTracking()
        End Sub

        ''' <summary>
        ''' The registry in this process (not handed to the tracking thread: Stopping), refreshed by the test: creation
        ''' order, lookup, duplicate IDs, echo of unknown sessions, and the lease clean-up. A lease runs out after 5
        ''' minutes (RemoteTrack's lease), so Mono's lease of two tracks is set to have run out and brought up to date
        ''' (its expiry field and UpdateState, as Mono's lease manager does).
        ''' </summary>
        <Fact>
        Public Sub RegistryKeepsOrderAndDropsExpiredTracksWithoutReferences()
            TracksHostScope.StopTracking()
            TrackingServices.Stopping = True
            Dim registry As New RemoteTracksManager()
            Try
                Dim ids = {Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid()}
                Dim tracks = ids.Select(Function(id, i) registry.CreateTrack(id, "T" & i, "C", Nothing)).ToArray()
                Assert.Equal(ids, registry.GetTrackIDs())
                Assert.Same(tracks(1), registry.FindTrack(ids(1)))
                Assert.Throws(Of ArgumentException)(Sub() registry.CreateTrack(ids(0), "again", "C", Nothing))
                Assert.Throws(Of RemotingException)(Sub() registry.Echo(Guid.NewGuid()))

                For Each track In tracks
                    RemotingServices.Marshal(track)
                Next
                tracks(1).AddThisDomainRef()
                For Each track In tracks.Take(2)
                    Dim lease = track.GetLifetimeService()
                    lease.GetType().GetField("_leaseExpireTime", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(lease, DateTime.Now.AddSeconds(-1))
                    lease.GetType().GetMethod("UpdateState", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(lease, Nothing)
                    Assert.Equal(LeaseState.Expired, CType(lease, ILease).CurrentState)
                Next

                CType(registry, IRefreshable).Refresh()

                Assert.Equal({ids(1), ids(2)}, registry.GetTrackIDs())
                Assert.Null(registry.FindTrack(ids(0)))
            Finally
                For Each id In registry.GetTrackIDs()
                    RemotingServices.Disconnect(registry.FindTrack(id))
                Next
            End Try
        End Sub

    End Class

End Namespace
