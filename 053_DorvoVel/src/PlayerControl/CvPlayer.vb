' Wraps a CVEditPlayer so callers can open a movie file, then play, pause, stop, seek,
' fast-forward and rewind it while reading a simplified state. Open validates SourceMovie and
' calls SetupNewPlayer, which builds the inner player and wires its callbacks, the rewind timer,
' the speed and pitch events, and the foot-pedal events; Open then polls until the video loads.
' Rewinding pauses the inner player while a one-shot timer steps the position backwards. The
' blRewinding and blFastForwarding flags are shared by the transport methods, GetPlayerState and
' the pedal handlers. Open must run before any transport call has an effect.
Option Strict On
Option Explicit On
Option Infer On


Imports CaptureAndConvert.ElvaRiaEditPlayer
Imports CaptureAndConvert.Graphs
Imports CaptureAndConvert
Imports ElvaRia.Components.FootpedalLibrary

Imports System.Timers.Timer
Imports System.Threading
Imports System.IO.File


Namespace PlayerControl

    Friend Class CvPlayer
        Implements IDisposable

#Region "Variables & Properties"

        ''' <summary>
        ''' Raised after Play, Pause, FastForward and Stop reach the inner player. It carries no
        ''' data, so listeners read State afterwards. Rewind, StopRewind, StopFastForward and
        ''' position changes do not raise it.
        ''' </summary>
        Friend Event PlayerStateChanged(ByVal sender As Object, ByVal e As EventArgs)
        ''' <summary>
        ''' GetPlayerState only ever returns Unknown, Playing, Paused or Stopped. FastForwarding and
        ''' Rewinding are never produced by this class.
        ''' </summary>
        Friend Enum PlayerState
            Unknown = 0
            Playing = 1
            Paused = 2
            Stopped = 3
            FastForwarding = 4
            Rewinding = 5
        End Enum

        Private blDisposed As Boolean
        Friend ReadOnly Property Disposed() As Boolean
            Get
                Return (Me.blDisposed)
            End Get
        End Property

        ''' <summary>
        ''' Handed to each new inner player as its Owner. Set it before Open or ReloadInputVideo,
        ''' because changing it later does not reach a player that already exists.
        ''' </summary>
        Private intOwnerHandle As Int32
        Friend Property Owner() As Int32
            Get
                Return (Me.intOwnerHandle)
            End Get
            Set(ByVal value As Int32)
                Me.intOwnerHandle = (value)
            End Set
        End Property

        Private cntSrcMovieFilePath As String
        Friend Property SourceMovie() As String
            Get
                If (Me.cntSrcMovieFilePath Is Nothing) Then
                    Me.cntSrcMovieFilePath = (String.Empty)
                End If
                Return (Me.cntSrcMovieFilePath)
            End Get
            Set(ByVal value As String)
                ' Normalises the path. Nothing, or a path with no file-name part such as
                ' "C:\videos\", becomes an empty string. Any other value is made absolute, so
                ' "clip.avi" resolves against the current directory.
                If (value Is Nothing) Then
                    Me.cntSrcMovieFilePath = (String.Empty)
                ElseIf (System.IO.Path.GetFileName(value).Length = (0)) Then
                    Me.cntSrcMovieFilePath = (String.Empty)
                Else
                    Me.cntSrcMovieFilePath = (System.IO.Path.GetFullPath(value))
                End If
            End Set
        End Property

        Friend ReadOnly Property State() As PlayerState
            Get
                Return (Me.GetPlayerState)
            End Get
        End Property

        Private ctrlPlayback As CvPlaybackControl
        Friend ReadOnly Property PlaybackControl() As CvPlaybackControl
            Get
                Return (Me.ctrlPlayback)
            End Get
        End Property

        ''' <summary>
        ''' Treats the inner player's Duration as seconds and converts it to 100-ns units. For
        ''' example, 12.5 becomes 125,000,000. Returns 0 when no player exists.
        ''' </summary>
        Friend ReadOnly Property DurationIn100NanoSec() As Long
            Get
                Return (Me.GetDurationIn100NanoSecond)
            End Get
        End Property

        ''' <summary>
        ''' Reads return 0 when there is no inner player. Writes are clamped to the range 0 through
        ''' the duration by SetPlayerCurrentPosition100NanoSecond, and are ignored when there is no
        ''' player.
        ''' </summary>
        Friend Property CurrentPositionIn100NanoSec() As Long
            Get
                Return (Me.GetPlayerCurrentPosition100NanoSecond)
            End Get
            Set(ByVal value As Long)
                Me.SetPlayerCurrentPosition100NanoSecond(value)
            End Set
        End Property

        Private cntPlayer As CVEditPlayer
        Private blRewinding As Boolean = (False)
        Private blFastForwarding As Boolean = (False)

        Private tmrRewinding As Timers.Timer
        Private tmrFastForwardIncrease As Timers.Timer
        Private tmrRewindIncrease As Timers.Timer
        ''' <summary>
        ''' RewindStep subtracts this amount, in 100-ns units, on each tick. The value 300,000
        ''' equals 30 ms of video, and StopRewind restores it.
        ''' </summary>
        Private intRewindIncrement As Integer = (300000)

#End Region

#Region "Construct & Destruct"

        Friend Sub New()
            Me.blDisposed = (False)
            Me.intOwnerHandle = (0)
            Me.ctrlPlayback = (New CvPlaybackControl)
            Me.cntSrcMovieFilePath = (String.Empty)
            Me.cntPlayer = (Nothing)
        End Sub

        ''' <summary>
        ''' The disposing flag is not consulted, so both paths tear down the inner player only once.
        ''' blDisposed is set even if DisposePlayer logged an error.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If (Me.blDisposed = (False)) Then
                Me.DisposePlayer()
            End If
            Me.blDisposed = (True)
        End Sub

        Overloads Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub 'Dispose

#End Region

#Region "Open Player & Cleanup"

        ''' <summary>
        ''' Does nothing when no player exists, and leaves cntPlayer set; UnloadPlayer clears the
        ''' reference. Errors are logged, while a ThreadAbortException is rethrown, as in the other
        ''' methods here.
        ''' </summary>
        Private Sub DisposePlayer()
            Try
                If (Me.cntPlayer IsNot Nothing) Then
                    If (Me.tmrRewinding IsNot Nothing) Then
                        Me.tmrRewinding.Stop()
                        Me.tmrRewinding.Dispose()
                    End If
                    ' Removing the handlers before every new setup keeps SetupNewPlayer from
                    ' attaching the same handlers twice when Open is called repeatedly.
                    RemoveHandler Me.ctrlPlayback.PlaySpeed.PlaybackRateChanged, AddressOf Me.OnPlaybackRateChanged
                    RemoveHandler Me.ctrlPlayback.PlaySpeed.PlaybackPitchChanged, AddressOf Me.OnPlaybackPitchChanged
                    RemoveHandler FootpedalEvents.ButtonPress, AddressOf Me.OnFootPedalPressed
                    RemoveHandler FootpedalEvents.ButtonRelease, AddressOf Me.OnFootPedalRelease
                    ' Clearing the callbacks before Dispose stops the disposed player from calling
                    ' back into this object.
                    Me.cntPlayer.CVEditPlayerEventCallback = (Nothing)
                    Me.cntPlayer.CVEditPlayerFailureCallback = (Nothing)
                    Me.cntPlayer.Dispose()
                End If
            Catch exThread As Threading.ThreadAbortException
                Throw (exThread)
            Catch exAny As Exception
                CvLog.RecordMessage(exAny, _
                    ("Error occurred while disposing player."), _
                    "{66F1D593-CCB7-42d1-9B2B-765E989A17E4}")
            End Try
        End Sub

        ''' <summary>
        ''' Validation failures are thrown inside the Try, so they are logged and the player is
        ''' unloaded instead of reaching the caller. Open therefore never reports failure directly;
        ''' callers can check State, which is Unknown without a player.
        ''' </summary>
        Friend Sub Open()
            Try
                If (Me.cntSrcMovieFilePath Is Nothing) Then
                    Throw (New NullReferenceException("No movie file provided"))
                ElseIf (Me.cntSrcMovieFilePath.Trim().Length = (0)) Then
                    Throw (New NullReferenceException("No movie file path is empty."))
                ElseIf (System.IO.Path.GetFileName(Me.cntSrcMovieFilePath).Length = (0)) Then
                    Throw (New NullReferenceException("Path doesn't contain file"))
                ElseIf (System.IO.File.Exists(Me.cntSrcMovieFilePath) = (False)) Then
                    Throw (New System.IO.FileNotFoundException("Cannot find movie file: " + Me.cntSrcMovieFilePath))
                End If

                ' Polls VideoLoaded every 200 ms for up to 10,000 ms, which means at most 50
                ' sleeps on the calling thread. If loading takes longer, Open returns with no
                ' error and VideoLoaded still false.
                Dim intInterval As Integer = (200)
                Dim intMaxTime As Integer = (10000)
                Dim intCurTime As Integer = (0)

                Me.SetupNewPlayer()

                ' Pitch shift must be on, or OnPlaybackPitchChanged will not pass pitch values to
                ' the player.
                Me.cntPlayer.UsePitchShift = True
                Me.cntPlayer.Open(Me.cntSrcMovieFilePath)

                While ((Me.cntPlayer.VideoLoaded = (False)) And (intCurTime < intMaxTime))
                    Thread.Sleep(intInterval)

                    intCurTime = (intCurTime + intInterval)
                End While

            Catch exThread As Threading.ThreadAbortException
                Throw (exThread)
            Catch exAny As Exception
                ' Show error in event log
                CvLog.RecordMessage(exAny, _
                    ("Error occurred while openning a movie file.") + (vbCrLf + ("Movie: ") + (Me.cntSrcMovieFilePath)), _
                    "{E941C5AA-B93D-41a8-B989-F4C17F3CC9D9}")
                Me.UnloadPlayer()
            End Try
        End Sub

#End Region

#Region "Play / Pause"

        ''' <summary>
        ''' Clears any rewind or fast-forward first, so the rewind timer stops and the speed control
        ''' drops its fast-forward rate before normal playback resumes.
        ''' </summary>
        Friend Sub Play()
            Try
                If (Me.cntPlayer IsNot Nothing) Then
                    If (Me.blRewinding = (True)) Then
                        Me.StopRewind()
                    End If
                    If (Me.blFastForwarding = (True)) Then
                        Me.StopFastForward()
                    End If
                    Me.cntPlayer.Play()
                    RaiseEvent PlayerStateChanged(Me, New EventArgs)
                End If
            Catch exThread As Threading.ThreadAbortException
                Throw (exThread)
            Catch exAny As Exception
                CvLog.RecordMessage(exAny, _
                    ("Error occurred while trying to play the video."), _
                    "{A79DA248-19B7-4916-A0E3-DC1CB2AF7DA9}")
            End Try
        End Sub

        Friend Sub Pause()
            Try
                If (Me.cntPlayer IsNot Nothing) Then
                    If (Me.blRewinding = (True)) Then
                        Me.StopRewind()
                    End If
                    If (Me.blFastForwarding = (True)) Then
                        Me.StopFastForward()
                    End If
                    Me.cntPlayer.Pause()
                    RaiseEvent PlayerStateChanged(Me, New EventArgs)
                End If
            Catch exThread As Threading.ThreadAbortException
                Throw (exThread)
            Catch exAny As Exception
                CvLog.RecordMessage(exAny, _
                    ("Error occurred while trying to pause the video."), _
                    "{DB705E31-6F89-4dcb-9029-463AFF16AE8A}")
            End Try
        End Sub

#End Region

#Region "Fast Forward"

        ''' <summary>
        ''' Sets the flag before switching the speed control to its fast-forward rate; this class
        ''' writes the rate to the inner player only in OnPlaybackRateChanged. An active rewind is
        ''' not stopped here, which is why the pedal handler calls Pause first.
        ''' </summary>
        Friend Sub FastForward()
            Try
                If (Me.cntPlayer IsNot Nothing) Then
                    Me.blFastForwarding = (True)
                    Me.ctrlPlayback.PlaySpeed.StartFastForwardRate()
                    Me.cntPlayer.Play()
                    RaiseEvent PlayerStateChanged(Me, New EventArgs)
                End If
            Catch exThread As Threading.ThreadAbortException
                Throw (exThread)
            Catch exAny As Exception
                CvLog.RecordMessage(exAny, _
                    ("Error occurred while trying to fast forward the video."), _
                    "{A79DA248-19B7-4916-A0E3-DC1CB2AF7DA9}")
            End Try
        End Sub

        ''' <summary>
        ''' Leaves play and pause unchanged, because its callers Play and Pause issue the next
        ''' transport command themselves.
        ''' </summary>
        Friend Sub StopFastForward()
            Me.blFastForwarding = (False)
            Me.ctrlPlayback.PlaySpeed.StopFastForwardRate()
        End Sub

        ''' <summary>
        ''' Steps the speed up only while a player exists and fast-forward is active.
        ''' </summary>
        Private Sub FastForwardIncrease()
            If (Me.cntPlayer IsNot Nothing) Then
                If (Me.blFastForwarding = (True)) Then
                    Me.ctrlPlayback.PlaySpeed.FastForwardStep()
                End If
            End If
        End Sub

#End Region

#Region "Rewind"

        ''' <summary>
        ''' Pauses the inner player and starts the one-shot timer. All backward motion comes from
        ''' RewindStep ticks, not from the player itself.
        ''' </summary>
        Friend Sub Rewind()
            Try
                If (Me.cntPlayer IsNot Nothing) Then
                    Me.cntPlayer.Pause()
                    Me.blRewinding = (True)
                    Me.tmrRewinding.Start()
                End If
            Catch exThread As Threading.ThreadAbortException
                Throw (exThread)
            Catch exAny As Exception
                CvLog.RecordMessage(exAny, _
                    ("Error occurred while trying to rewind the video."), _
                    "{A79DA248-19B7-4916-A0E3-DC1CB2AF7DA9}")
            End Try
        End Sub

        ''' <summary>
        ''' Can be called from Play, Pause or RewindStep. RewindStep runs on the timer's thread.
        ''' </summary>
        Friend Sub StopRewind()
            Me.blRewinding = (False)
            Me.intRewindIncrement = (300000)
            Me.tmrRewinding.Stop()
        End Sub

        Private Sub RewindIncrease()
            Me.intRewindIncrement *= (2)
        End Sub

        ''' <summary>
        ''' Runs on a thread-pool thread from the timer's Elapsed event. Because AutoReset is False,
        ''' each tick restarts the timer itself, so steps never overlap. Example: 10,000,000 minus
        ''' 300,000 gives 9,700,000, and the timer restarts. At 200,000 the result is -100,000, so
        ''' the position is pinned to 0 and rewinding ends.
        ''' </summary>
        Private Sub RewindStep()
            Dim longTotalPosition = (Me.CurrentPositionIn100NanoSec - Me.intRewindIncrement)

            If longTotalPosition <= 0 Then
                Me.CurrentPositionIn100NanoSec = (0)
                Me.StopRewind()
            Else
                Me.CurrentPositionIn100NanoSec = (longTotalPosition)
                Me.tmrRewinding.Start()
            End If

            ' Play or Pause on another thread may clear blRewinding while this step runs. This
            ' check stops the timer that was restarted above in that case.
            If (Me.blRewinding = False) Then
                Me.StopRewind()
            End If
        End Sub

#End Region

#Region "Stop"

        ''' <summary>
        ''' Also called from OnPlayerEventCallback. It does not clear the rewind or fast-forward
        ''' flags.
        ''' </summary>
        Friend Sub [Stop]()
            Try
                If (Me.cntPlayer IsNot Nothing) Then
                    Me.cntPlayer.Stop()
                    RaiseEvent PlayerStateChanged(Me, New EventArgs)
                End If
            Catch exThread As Threading.ThreadAbortException
                Throw (exThread)
            Catch exAny As Exception
                CvLog.RecordMessage(exAny, _
                    ("Error occurred while trying to stop the video."), _
                    "{96CCE9EF-14E0-4b0d-AC17-D4D4BDA29B5C}")
            End Try
        End Sub

#End Region

#Region "Repaint"

        ''' <summary>
        ''' Any failure here is ignored without logging.
        ''' </summary>
        Friend Sub RepaintRenderer()
            Try
                If (Me.cntPlayer IsNot Nothing) Then
                    Me.cntPlayer.RepaintRenderer()
                End If
            Catch exThread As Threading.ThreadAbortException
                Throw (exThread)
            Catch exAny As Exception
                ' Keep silence here
            End Try
        End Sub

#End Region

#Region "Re-load player"

        ' This method is created as there is a problem with the settings 
        ' made to the video decoder. To the video decoder, you can change
        ' the DeinterlaceMode with an option of: None, Automatic or Force Deinterlace.
        ' However, when some of the settings are kept on the video, a different filter
        ' will be required to fit the graph which is already built. The project "subtitle"
        ' is one of the tool that manipulate on the video and test that kind of setting,
        ' so we must added this method in order to solve the problem.
        Friend Sub ReloadInputVideo()
            CvLog.RecordMessage(Nothing, "ReloadInputVideo.", "{ACF50D41-8865-44BA-9EE8-796466A95E1A}")

            ' Acts only on a loaded video. State and position are captured before disposal because
            ' both come from the old player. Only the inner player is replaced; the rewind timer
            ' and the speed, pitch and pedal subscriptions made by SetupNewPlayer stay in place.
            If (IsNothing(Me.cntPlayer) = False AndAlso Me.cntPlayer.VideoLoaded = True) Then
                Dim status = Me.State
                Dim curPos = (Me.cntPlayer.CurrentPositionIn100NanoSec)
                Me.cntPlayer.Dispose()
                Me.cntPlayer = Nothing
                Me.cntPlayer = New CVEditPlayer(Me.cntSrcMovieFilePath, False, ApplicationSource.SubtitleCreator)
                Me.cntPlayer.Owner = Me.intOwnerHandle
                Me.cntPlayer.CVEditPlayerEventCallback = (New OnEvent(AddressOf Me.OnPlayerEventCallback))
                Me.cntPlayer.CVEditPlayerFailureCallback = (New OnFailure(AddressOf Me.OnPlayerEventFailureCallback))

                Me.cntPlayer.UsePitchShift = True
                Me.cntPlayer.Open(Me.cntSrcMovieFilePath)

                Dim intInterval As Integer = (200)
                Dim intMaxTime As Integer = (10000)
                Dim intCurTime As Integer = (0)

                While ((Me.cntPlayer.VideoLoaded = (False)) And (intCurTime < intMaxTime))
                    Thread.Sleep(intInterval)

                    intCurTime = (intCurTime + intInterval)
                End While

                ' GetPlayerState reports Playing while rewinding or fast-forwarding, so those
                ' cases take the Playing branch, where the position is restored and Play clears
                ' the mode. Stopped and Unknown leave the new player at its initial position.
                Select Case status
                    Case PlayerState.Unknown, PlayerState.Stopped, PlayerState.FastForwarding, PlayerState.Rewinding
                        ' Ignore
                    Case PlayerState.Playing
                        Me.cntPlayer.CurrentPositionIn100NanoSec = curPos
                        Me.Play()
                    Case PlayerState.Paused
                        Me.cntPlayer.CurrentPositionIn100NanoSec = curPos
                        Me.Pause()
                End Select
            End If
        End Sub

#End Region

#Region "Setup & Unload player"

        ''' <summary>
        ''' A new 10-ms one-shot rewind timer is created on every setup. The pedal registration
        ''' after the Try runs even if creating the player failed.
        ''' </summary>
        Private Sub SetupNewPlayer()
            Try
                Me.DisposePlayer()

                Me.cntPlayer = New CVEditPlayer(Me.cntSrcMovieFilePath, False, ApplicationSource.SubtitleCreator)
                Me.cntPlayer.Owner = Me.intOwnerHandle
                Me.cntPlayer.CVEditPlayerEventCallback = (New OnEvent(AddressOf Me.OnPlayerEventCallback))
                Me.cntPlayer.CVEditPlayerFailureCallback = (New OnFailure(AddressOf Me.OnPlayerEventFailureCallback))

                ' Rewinding timer
                Me.tmrRewinding = (New Timers.Timer(10))
                ' Each Elapsed fires once; RewindStep decides whether to start the timer again.
                Me.tmrRewinding.AutoReset = (False)
                AddHandler Me.tmrRewinding.Elapsed, Sub(s, e) Me.RewindStep()

                AddHandler Me.ctrlPlayback.PlaySpeed.PlaybackRateChanged, AddressOf Me.OnPlaybackRateChanged
                AddHandler Me.ctrlPlayback.PlaySpeed.PlaybackPitchChanged, AddressOf Me.OnPlaybackPitchChanged

            Catch exThread As Threading.ThreadAbortException
                Throw (exThread)
            Catch exAny As Exception
                ' Send error report
                CvLog.RecordMessage(exAny, _
                    ("Error occurred while setting up new player."), _
                    "{32908596-2DE7-4098-AEA1-DF7F0450FC66}")
            End Try

            Footpedals.RegisterAll(False)
            AddHandler FootpedalEvents.ButtonPress, AddressOf Me.OnFootPedalPressed
            AddHandler FootpedalEvents.ButtonRelease, AddressOf Me.OnFootPedalRelease
        End Sub

        ''' <summary>
        ''' Afterwards every transport call does nothing and State reports Unknown, until Open runs
        ''' again.
        ''' </summary>
        Private Sub UnloadPlayer()
            If (Me.cntPlayer IsNot Nothing) Then
                Me.DisposePlayer()
                Me.cntPlayer = Nothing
            End If
        End Sub

#End Region

#Region "Property Get & Set"

        ''' <summary>
        ''' Rewind pauses the inner player, so a paused player with blRewinding set is reported as
        ''' Playing. Fast-forward uses Play, so it is reported as Playing too. Any exception yields
        ''' Unknown.
        ''' </summary>
        Private Function GetPlayerState() As PlayerState
            Dim enState As PlayerState

            Try
                If (Me.cntPlayer Is Nothing) Then
                    enState = CvPlayer.PlayerState.Unknown
                ElseIf (Me.cntPlayer.State = ElvaRiaEditPlayer.PlayerState.Pause) Then
                    enState = If(Me.blRewinding = (True), CvPlayer.PlayerState.Playing, CvPlayer.PlayerState.Paused)
                ElseIf (Me.cntPlayer.State = ElvaRiaEditPlayer.PlayerState.Play) Then
                    enState = CvPlayer.PlayerState.Playing
                ElseIf (Me.cntPlayer.State = ElvaRiaEditPlayer.PlayerState.Stop) Then
                    enState = CvPlayer.PlayerState.Stopped
                Else
                    enState = CvPlayer.PlayerState.Unknown
                End If
            Catch exThread As Threading.ThreadAbortException
                Throw (exThread)
            Catch exAny As Exception
                enState = CvPlayer.PlayerState.Unknown
                ' Keep silence
            End Try

            Return (enState)
        End Function

        ''' <summary>
        ''' If reading throws, execution falls out of the Try and the function returns Long's
        ''' default value, 0.
        ''' </summary>
        Private Function GetPlayerCurrentPosition100NanoSecond() As Long
            Try
                If (Me.cntPlayer Is Nothing) Then Return (0)

                Return (Me.cntPlayer.CurrentPositionIn100NanoSec)
            Catch exThread As Threading.ThreadAbortException
                Throw (exThread)
            Catch exAny As Exception
                ' Keep silence here
            End Try
        End Function

        ''' <summary>
        ''' With a Duration of 12.5 s, the upper bound is 125,000,000. Setting 130,000,000 stores
        ''' 125,000,000, and setting -5 stores 0. Failures are ignored.
        ''' </summary>
        Private Sub SetPlayerCurrentPosition100NanoSecond(ByVal intNewPosition As Long)
            Try
                If (Me.cntPlayer IsNot Nothing) Then

                    If (intNewPosition < 0) Then
                        Me.cntPlayer.CurrentPositionIn100NanoSec = (0)

                    ElseIf (intNewPosition > (10000000 * (Me.cntPlayer.Duration))) Then
                        Me.cntPlayer.CurrentPositionIn100NanoSec = CLng(Me.cntPlayer.Duration * 10000000)

                    Else
                        Me.cntPlayer.CurrentPositionIn100NanoSec = (intNewPosition)
                    End If
                End If
            Catch exThread As Threading.ThreadAbortException
                Throw (exThread)
            Catch exAny As Exception
                ' Keep silence here
            End Try
        End Sub

        ''' <summary>
        ''' If Duration throws, the function falls through and returns 0, the same as when there is
        ''' no player.
        ''' </summary>
        Private Function GetDurationIn100NanoSecond() As Long
            Try
                If (Me.cntPlayer Is Nothing) Then Return (0)

                Return (CLng(10000000 * (Me.cntPlayer.Duration)))
            Catch exThread As Threading.ThreadAbortException
                Throw (exThread)
            Catch exAny As Exception
                ' Keep silence here.
            End Try
        End Function

#End Region

#Region "Playback & Player Event"

        ''' <summary>
        ''' Event code 1 with both parameters zero calls Stop, which raises PlayerStateChanged.
        ''' Codes 83 and 13 are matched but take no action, and other codes are ignored.
        ''' </summary>
        Private Sub OnPlayerEventCallback(ByVal evCode As Int32, ByVal param1 As Int32, ByVal param2 As Int32)
            Try
                If ((evCode = (1)) And (param1 = (0)) And (param2 = (0))) Then
                    Me.Stop()

                ElseIf ((evCode = (83)) And (param1 = (1)) And (param2 = (0))) Then
                    ' This is our custom playback rate change event code, it also has speed as param1
                    ' but the playback rate =( param1 / 100D )
                    ' i.e. Slow 50% = 50
                    '      Fast 200% = 200

                ElseIf ((evCode = (13)) And (param1 = 0) And (param2 = 0)) Then
                End If

            Catch exAny As Exception
                ' send feedback report
                CvLog.RecordMessage(exAny, _
                    ("Error occurred while handling player event callback."), _
                    "{53CC768F-4AE7-478e-84B6-52534A8CBF39}")
            End Try
        End Sub

        ''' <summary>
        ''' Inner-player failures are only logged, with no message text. The player is not unloaded.
        ''' </summary>
        Private Sub OnPlayerEventFailureCallback(ByVal ex As Exception)
            CvLog.RecordMessage(ex, Nothing, "{A2EF0B17-344E-4d00-AA0D-CFD734C6D420}")
        End Sub

        ''' <summary>
        ''' This is the only code here that writes the inner player's PlaybackRate. Fast-forward and
        ''' any other speed changes on the shared control reach the player through this handler.
        ''' </summary>
        Private Sub OnPlaybackRateChanged(ByVal sender As Object, ByVal e As EventArgs)
            Try
                If (Me.cntPlayer IsNot Nothing) Then
                    Me.cntPlayer.PlaybackRate = (Me.ctrlPlayback.PlaySpeed.PlaybackRate)
                End If
            Catch exThread As Threading.ThreadAbortException
                Throw (exThread)
            Catch exAny As Exception
                CvLog.RecordMessage(exAny, _
                    ("Error occurred while handling playback rate changed event."), _
                    "{4269511D-8C0B-4611-9246-1FBAD4F82E16}")
            End Try
        End Sub

        ''' <summary>
        ''' Pitch is applied only when UsePitchShift is set, and both Open and ReloadInputVideo set
        ''' it.
        ''' </summary>
        Private Sub OnPlaybackPitchChanged(ByVal sender As Object, ByVal e As EventArgs)
            Try
                If ((Me.cntPlayer IsNot Nothing) AndAlso (Me.cntPlayer.UsePitchShift = True)) Then
                    Me.cntPlayer.AudioPitch = (Me.ctrlPlayback.PlaySpeed.PlaybackPitchRate)
                End If
            Catch exThread As Threading.ThreadAbortException
                Throw (exThread)
            Catch exAny As Exception
                CvLog.RecordMessage(exAny, _
                    ("Error occurred while handling playback pitch changed event."), _
                    "{XX:CHANGE}")
            End Try
        End Sub

#End Region

#Region "Footpedals"

        ''' <summary>
        ''' A start/stop press is ignored during rewind or fast-forward. Fast-forward and rewind
        ''' presses call Pause first, which ends the other mode. Because every release pauses, each
        ''' mode lasts only while the pedal is held.
        ''' </summary>
        Private Sub OnFootPedalPressed(ByVal sender As Object, ByVal e As ElvaRia.Components.FootpedalLibrary.FootpedalEventArgs)
            If (e.button.IsStartStop) Then
                If ((Me.blRewinding = True) Or (Me.blFastForwarding = True)) Then
                Else
                    Me.Play()
                End If
            ElseIf (e.button.IsFastForward) Then
                Me.Pause()
                Me.FastForward()
            ElseIf (e.button.IsRewind) Then
                Me.Pause()
                Me.Rewind()
            End If
        End Sub

        ''' <summary>
        ''' Every release pauses, including the start/stop pedal's, so playback started by that
        ''' pedal also stops when it is released.
        ''' </summary>
        Private Sub OnFootPedalRelease(ByVal sender As Object, ByVal e As FootpedalEventArgs)
            Me.Pause()
        End Sub

#End Region

    End Class 'CvPlayer
End Namespace
