Option Strict On
Option Explicit On

Imports ElvaRia.Upload.Components.IPC
Imports ElvaRia.Upload.Components.IPC.ServiceIPC
Imports ElvaRia.Tracking

Namespace ServiceIPC

#Region " ReceiverBase "

    ''' <summary>
    ''' Base for the receivers. It connects to the remote tracks manager and holds at most one
    ''' listener on the service track. It passes changes of the subclass's key on to OnTrackChanged.
    ''' </summary>
    Friend MustInherit Class ReceiverBase
        Implements IDisposable

        ''' <summary>
        ''' The last known status of the tracks manager.
        ''' </summary>
        ''' <remarks></remarks>
        Private trkMgrStatus As TrackStatus

        ''' <summary>
        ''' Uses IDisposable.
        ''' </summary>
        ''' <param name="disposing"></param>
        ''' <remarks></remarks>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            ' Cleanup runs only once. Later calls only set the flag again.
            If Not Me.disposedValue Then
                Me.CloseListener()
                Me.CloseTracksManager()
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "

        ''' <summary>
        ''' Disposes this object.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Try to connect to the server.
        ''' </summary>
        ''' <returns>True if connection is available, otherwise False.</returns>
        ''' <remarks></remarks>
        Public Overridable Function TryConnectToServer() As Boolean
            'close current listener, and the manager of an earlier call (GetManager makes a new
            'one each time), so only one manager's handlers stay attached
            CloseListener()
            CloseTracksManager()


            'get service URL
            Dim trkMgrUrl As String = GetServiceUrl()

            '1. Gets the Track Manager;
            '2. Adds event handlers;
            Me.trkManager = TracksManagerAccessor.Default.GetManager(trkMgrUrl)
            ' StatusChanged lets the receiver create the listener later, even if none is found
            ' now, and drop it again when the status changes.
            AddHandler Me.trkManager.StatusChanged, AddressOf Me.trkMgr_OnStatusChanged
            AddHandler Me.trkManager.TrackAdded, AddressOf Me.trkMgr_OnTrackAdded

            'tries to create a listener.
            Return Me.CreateListener(Me.trkManager)
        End Function

        ''' <summary>
        ''' Checks if the state expires or not.
        ''' </summary>
        ''' <param name="state">The state to be checked.</param>
        ''' <returns></returns>
        ''' <remarks>If the state expires it doesn't make sense to display it. It is probably better just to discard it.</remarks>
        Protected Overridable Function DoesStateExpire(ByVal state As ServiceState) As Boolean
            ' TimeSpan.MinValue means no expiry. The check is for that exact value.
            If Me.stateExpiryTimeSpan = TimeSpan.MinValue Then
                'no expiry time span is set. So, it never expires
                Return False
            End If

            ' UpdateTime is compared with local time. Example: a state updated at 12:00:00 with a
            ' 10 second span expires after 12:00:10.
            Return state.UpdateTime + Me.stateExpiryTimeSpan < DateTime.Now
        End Function

        ''' <summary>
        ''' Gets the registered key for file states.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected MustOverride Function GetPropertyKey() As String

        ''' <summary>
        ''' The track has been changed.
        ''' </summary>
        ''' <param name="sender">The source of the event.</param>
        ''' <param name="e">A <see cref="TrackChangedEventArgs" /> that contains the event data.</param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnTrackChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
            'nothing to do
        End Sub

        ''' <summary>
        ''' Update Tracks manager sub on status changed
        ''' </summary>
        ''' <param name="sender">The source of the event.</param>
        ''' <param name="status">The track status of the track manager.</param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnTrackManagerStatusChanged(ByVal sender As Object, ByVal status As TrackStatus)
            'nothing to do
        End Sub

        ''' <summary>
        ''' Gets the value of a track property.
        ''' </summary>
        ''' <typeparam name="T">The type of the value.</typeparam>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overridable Function GetPropertyValue(Of T)() As T
            ' Returns Nothing (the default of T) when there is no listener or no value under the
            ' key. A value of another type makes the CType throw.
            If Not Me.trkListener Is Nothing AndAlso Not Me.trkListener(Me.GetPropertyKey()) Is Nothing Then
                Return CType(Me.trkListener(Me.GetPropertyKey()), T)
            End If

            'no value has been set in the track. So just return nothing.
            Return Nothing
        End Function

        ''' <summary>
        ''' Gets the service URL.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overridable Function GetServiceUrl() As String
            Dim result As String = Nothing

            ' If several entries are registered for RemoteTracksManager, the last one wins. If
            ' there are none, Nothing is returned.
            For Each entry As System.Runtime.Remoting.WellKnownClientTypeEntry In System.Runtime.Remoting.RemotingConfiguration.GetRegisteredWellKnownClientTypes()
                If entry.ObjectType Is GetType(RemoteTracksManager) Then
                    result = entry.ObjectUrl
                End If
            Next

            Return result
        End Function

#End Region

#Region " Private Properties "

        ''' <summary>
        ''' Closes the <see cref="TracksManager" />.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CloseTracksManager()
            ' The manager taken by the last TryConnectToServer, if any.
            If Not Me.trkManager Is Nothing Then
                'remove the related events and close it
                RemoveHandler Me.trkManager.StatusChanged, AddressOf Me.trkMgr_OnStatusChanged
                RemoveHandler Me.trkManager.TrackAdded, AddressOf Me.trkMgr_OnTrackAdded
                Me.trkManager.Dispose()
                Me.trkManager = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Creates the <see cref="ITrackListener" />.
        ''' </summary>
        ''' <param name="trkMgr">The track manager.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function CreateListener(ByVal trkMgr As TracksManager) As Boolean
            ' Listeners that do not match are disposed as they are skipped. The loop stops at the
            ' first match, so later listeners are left untouched.
            For Each trk As ITrackListener In trkMgr.GetListeners()
                If trk.Category = "ElvaRiaOnline" AndAlso trk.Name = "Service" Then
                    ' Drops any listener already held before taking the new one, so only one
                    ' Changed handler stays attached.
                    CloseListener()

                    Me.trkListener = trk
                    AddHandler Me.trkListener.Changed, AddressOf Me.trkListener_OnTrackChanged
                    Return True
                Else
                    trk.Dispose()
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Close the <see cref="ITrackListener" />.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CloseListener()
            If Not Me.trkListener Is Nothing Then
                RemoveHandler Me.trkListener.Changed, AddressOf Me.trkListener_OnTrackChanged
                Me.trkListener.Dispose()
                Me.trkListener = Nothing
            End If
        End Sub

#End Region

#Region " Event Handlers "
        ''' <summary>
        ''' Connects for service changes and updates its status
        ''' </summary>
        ''' <param name="sender">The source of the event.</param>
        ''' <param name="e">An <see cref="EventArgs" /> that contains the event data.</param>
        ''' <remarks></remarks>
        Private Sub trkMgr_OnStatusChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim trkMgr As TracksManager = CType(sender, TracksManager)
            ' Status 2 creates a listener only if none is held, and status 1 drops it. Any other
            ' status leaves the listener as it is.
            If trkMgr.Status = 2 Then
                If Me.trkListener Is Nothing Then
                    Me.CreateListener(trkMgr)
                End If
            ElseIf trkMgr.Status = 1 Then
                Me.CloseListener()
            End If
            ' Subclasses are told only when the status differs from the last one seen. The first
            ' event compares against the default TrackStatus.
            If Not Me.trkMgrStatus = trkMgr.Status Then
                Me.trkMgrStatus = trkMgr.Status
                Me.OnTrackManagerStatusChanged(Me, Me.trkMgrStatus)
            End If
        End Sub

        Private Sub trkMgr_OnTrackAdded(ByVal sender As Object, ByVal e As TrackAddedEventArgs)
            Console.WriteLine("New track added. Category: {0}; ID: {1}; Name: {2}", e.Category, e.ID, e.Name)
        End Sub

        ''' <summary>
        ''' Passes changes of the watched track property on to <see cref="OnTrackChanged" />.
        ''' </summary>
        ''' <param name="sender">The source of the event.</param>
        ''' <param name="e">A <see cref="TrackChangedEventArgs" /> that contains the event data.</param>
        ''' <remarks></remarks>
        Private Sub trkListener_OnTrackChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
            ' Only changes to this receiver's own key reach OnTrackChanged. The name comparison is
            ' exact and case-sensitive.
            If Not e Is Nothing AndAlso Not e.PropertyName Is Nothing AndAlso e.PropertyName.ToString = Me.GetPropertyKey() Then
                Me.OnTrackChanged(sender, e)
            End If
        End Sub
#End Region

#Region " Declarations "
        ''' <summary>
        ''' indicates if this object has been disposed.
        ''' </summary>
        ''' <remarks></remarks>
        Private disposedValue As Boolean = False

        ''' <summary>
        ''' The state expiration timespan. Any state which is older than this timespan (from now)
        ''' should be considered as 'expired' and be discarded instead of displayed.
        ''' </summary>
        ''' <remarks>Leaving this value at TimeSpan.MinValue means the state will never expire.</remarks>
        Protected stateExpiryTimeSpan As TimeSpan = TimeSpan.MinValue

        ''' <summary>
        ''' The track listener.
        ''' </summary>
        ''' <remarks></remarks>
        Private trkListener As ITrackListener = Nothing

        ''' <summary>
        ''' The tracks manager whose events this receiver handles.
        ''' </summary>
        ''' <remarks></remarks>
        Private trkManager As TracksManager = Nothing

#End Region

    End Class

#End Region

End Namespace
