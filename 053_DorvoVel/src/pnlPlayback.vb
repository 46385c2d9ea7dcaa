''' <summary>
''' Dialog panel that shows and adjusts the playback rate and pitch of one connected player.
''' Connecting subscribes to the player's rate and pitch change events, which, like the Load
''' handler, call the two display updaters that copy player values times 100 into the track bars,
''' numeric box and pitch label. User input on those controls flows the other way, divided by 100
''' and written back to the player. The shared blUpdating flag stops the control handlers from
''' writing back while the panel fills its own controls. Disposing the panel or connecting another
''' player first removes the event subscriptions.
''' </summary>
Friend Class pnlPlayback
    Implements ICvPlayerController
    Friend Const PREFERENCE_OPTION_ID As String = "{3AF24797-713F-45bf-A8F8-46969437934D}"
#Region "Member Variables"
    ''' <summary>
    ''' Parameterless delegate that lets each display updater queue itself onto the UI thread with
    ''' BeginInvoke.
    ''' </summary>
    Private Delegate Sub ProcedureDelegate()
    ''' <summary>
    ''' True while the panel itself assigns control values, so the Scroll and ValueChanged handlers
    ''' skip writing to the player; for example, assigning numRate.Value raises ValueChanged, which
    ''' would otherwise set the rate and also force the pitch to its reciprocal.
    ''' </summary>
    Private blUpdating As Boolean
    ''' <summary>
    ''' Connected player, or Nothing when none is connected; every handler checks for Nothing before
    ''' using it.
    ''' </summary>
    Private cntPlayer As PlayerControl.CvPlayer
#End Region

#Region "Properties"
    Friend Property MainPlayer() As PlayerControl.CvPlayer Implements ICvPlayerController.MainPlayer
        Get
            Return cntPlayer
        End Get
        Set(ByVal Value As PlayerControl.CvPlayer)
            ' Goes through ConnectToPlayer, so assigning Nothing or a disposed player leaves the
            ' current player connected.
            ConnectToPlayer(Value)
        End Set
    End Property
#End Region

#Region "Constructor & Destructor"
    Public Sub New()
        MyBase.New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        blUpdating = False
        cntPlayer = Nothing
    End Sub
#End Region

#Region "Public Methods"
    Private Sub ConnectToPlayer(ByVal lpNewPlayer As PlayerControl.CvPlayer) Implements ICvPlayerController.ConnectToPlayer
        ' A null or disposed player is ignored and the existing connection stays unchanged.
        If (lpNewPlayer IsNot Nothing) AndAlso (Not lpNewPlayer.Disposed) Then
            ' Unhooks the previous player first so its events no longer reach this panel and
            ' handlers are not added twice.
            DisconnectFromPlayer()

            cntPlayer = lpNewPlayer
            AddHandler cntPlayer.PlaybackControl.PlaySpeed.PlaybackRateChanged, AddressOf OnPlaybackRateChanged
            AddHandler cntPlayer.PlaybackControl.PlaySpeed.PlaybackPitchChanged, AddressOf OnPlaybackPitchChanged
        End If
    End Sub

    Private Sub DisconnectFromPlayer() Implements ICvPlayerController.DisconnectFromPlayer
        If cntPlayer IsNot Nothing Then
            ' RemoveHandler must name the same handler methods used in ConnectToPlayer, otherwise
            ' the old player keeps calling this panel.
            RemoveHandler cntPlayer.PlaybackControl.PlaySpeed.PlaybackRateChanged, AddressOf OnPlaybackRateChanged
            RemoveHandler cntPlayer.PlaybackControl.PlaySpeed.PlaybackPitchChanged, AddressOf OnPlaybackPitchChanged
            cntPlayer = Nothing
        End If
    End Sub
#End Region

#Region "Private Method"
#Region "Speed"
    Private Sub InitializeTrackBar()
        Try
            ' Track bar units are percent times one, so 100 means normal speed; the range matches
            ' the numeric box and the clamping in the updaters.
            trkPlaybackRate.Minimum = 38
            trkPlaybackRate.Maximum = 162
            ' With range 162 - 38 = 124, SmallChange is CInt(1.24) = 1 and LargeChange below is
            ' CInt(12.4) = 12.
            trkPlaybackRate.SmallChange = CInt((trkPlaybackRate.Maximum - trkPlaybackRate.Minimum) / 100)
            trkPlaybackRate.LargeChange = CInt((trkPlaybackRate.Maximum - trkPlaybackRate.Minimum) / 10)

            trkPlaybackPitch.Minimum = 38
            trkPlaybackPitch.Maximum = 162
            trkPlaybackPitch.SmallChange = CInt((trkPlaybackPitch.Maximum - trkPlaybackPitch.Minimum) / 100)
            trkPlaybackPitch.LargeChange = CInt((trkPlaybackPitch.Maximum - trkPlaybackPitch.Minimum) / 10)
        Catch exp As System.Threading.ThreadAbortException
            ' Thread aborts are rethrown here and in every handler so only ordinary errors are
            ' logged and absorbed.
            Throw exp
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while initializing track bar.", "{C2D8E279-4127-44b2-A885-265480C4B538}")
        End Try
    End Sub

    Private Sub InitializeNumericUpDown()
        Try
            numRate.Minimum = 38
            numRate.Maximum = 162
            ' Builds the label from the limits just set, giving "(38%  -  162%)".
            lblRateDescription.Text = String.Format("({0}%  -  {1}%)", numRate.Minimum, numRate.Maximum)
        Catch exp As System.Threading.ThreadAbortException
            Throw exp
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while initializing numeric up down.", "{2A5FB374-FCD7-40fe-B427-E3289DA10A63}")
        End Try
    End Sub

    Private Sub UpdateSpeedDisplay()
        Try
            If cntPlayer IsNot Nothing Then
                ' Called from player events that may arrive on another thread; in that case the
                ' method reposts itself to the UI thread and returns without waiting.
                If Me.InvokeRequired Then
                    Dim d As New ProcedureDelegate(AddressOf Me.UpdateSpeedDisplay)
                    Me.BeginInvoke(d)
                Else
                    Dim val As Integer = 0
                    Dim temp As Integer = 0
                    Try
                        blUpdating = True

                        ' The rate is scaled to percent and clamped to the track bar range; for
                        ' example, a rate of 1.75 gives 175, which is above 162, so the bar shows
                        ' 162.
                        val = CInt(cntPlayer.PlaybackControl.PlaySpeed.PlaybackRate * 100)
                        If val < trkPlaybackRate.Minimum Then
                            trkPlaybackRate.Value = trkPlaybackRate.Minimum
                        ElseIf val > trkPlaybackRate.Maximum Then
                            trkPlaybackRate.Value = trkPlaybackRate.Maximum
                        Else
                            trkPlaybackRate.Value = val
                        End If

                        ' The numeric box gets the same scaled value with its own clamp, because
                        ' assigning a value outside Minimum to Maximum would throw.
                        temp = CInt(cntPlayer.PlaybackControl.PlaySpeed.PlaybackRate * 100)
                        If temp < numRate.Minimum Then
                            numRate.Value = numRate.Minimum
                        ElseIf temp > numRate.Maximum Then
                            numRate.Value = numRate.Maximum
                        Else
                            numRate.Value = temp
                        End If
                    Catch exp As Exception
                        Throw exp
                    Finally
                        ' Cleared in Finally so a failed update cannot leave user input
                        ' permanently ignored.
                        blUpdating = False
                    End Try
                End If
            End If
        Catch exp As System.Threading.ThreadAbortException
            Throw exp
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while updating speed display.", "{D59B10F2-A3AE-4117-BC4F-990B9A402B5C}")
        End Try
    End Sub
#End Region

#Region "Pitch"
    Private Sub UpdatePitchDisplay()
        Try
            If cntPlayer IsNot Nothing Then
                If Me.InvokeRequired Then
                    Dim d As New ProcedureDelegate(AddressOf Me.UpdatePitchDisplay)
                    Me.BeginInvoke(d)
                Else
                    Dim val As Integer = 0
                    Dim pct As Integer = 0
                    Try
                        blUpdating = True

                        ' Same percent scaling and clamping as the rate display, applied to the
                        ' pitch rate.
                        val = CInt(cntPlayer.PlaybackControl.PlaySpeed.PlaybackPitchRate * 100)
                        If val < trkPlaybackPitch.Minimum Then
                            trkPlaybackPitch.Value = trkPlaybackPitch.Minimum
                        ElseIf val > trkPlaybackPitch.Maximum Then
                            trkPlaybackPitch.Value = trkPlaybackPitch.Maximum
                        Else
                            trkPlaybackPitch.Value = val
                        End If

                        pct = CInt(cntPlayer.PlaybackControl.PlaySpeed.PlaybackPitchRate * 100)
                        ' The label shows the unclamped percentage, so it can read outside the 38
                        ' to 162 range while the bar sits at an end.
                        lblPitchPct.Text = String.Format("{0}%", pct)
                    Catch exp As System.Threading.ThreadAbortException
                        Throw exp
                    Catch exp As Exception
                        Throw exp
                    Finally
                        blUpdating = False
                    End Try
                End If
            End If
        Catch exp As System.Threading.ThreadAbortException
            Throw exp
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while updating pitch display.", "{E5808728-8CC6-45df-93B3-C1A5D1BA21A5}")
        End Try
    End Sub
#End Region
#End Region

#Region "Event Handler"
    Private Sub pnlPlayback_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Suppresses write-backs to the player while the controls receive their limits and
            ' first values.
            blUpdating = True
            Me.Text = My.Application.Info.Title & " - " & "Adjust Playback Speed"

            ' Limits must be set before the updaters run so their clamping compares against the
            ' final ranges.
            InitializeTrackBar()
            InitializeNumericUpDown()
            UpdateSpeedDisplay()
            UpdatePitchDisplay()
        Catch exp As System.Threading.ThreadAbortException
            Throw exp
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while playback speed control form is being loaded.", "{5BDBB25D-BA4F-49bb-9FC4-3867E11B2316}")
        Finally
            blUpdating = False
        End Try
    End Sub

    Private Sub pnlPlayback_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LocationChanged
        Try
            If cntPlayer IsNot Nothing Then
                ' Asks the player to redraw its renderer whenever the panel moves; any ordinary
                ' error from this is silently ignored.
                cntPlayer.RepaintRenderer()
            End If
        Catch exp As System.Threading.ThreadAbortException
            Throw exp
        Catch exp As Exception
        End Try
    End Sub

    Private Sub pnlPlayback_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Removes the player subscriptions so the player's events stop calling into a disposed
        ' panel.
        DisconnectFromPlayer()
    End Sub

    Private Sub trkPlaybackRate_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trkPlaybackRate.Scroll
        Try
            If (cntPlayer IsNot Nothing) AndAlso (Not blUpdating) Then
                ' Converts the bar value back to a rate; a value of 150 sets PlaybackRate to 1.5.
                cntPlayer.PlaybackControl.PlaySpeed.PlaybackRate = trkPlaybackRate.Value / 100
            End If
        Catch exp As System.Threading.ThreadAbortException
            Throw exp
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while handling playback rate scroll.", "{6B3E1D52-0F7A-4c1e-9D28-7A4C5E93B1F6}")
            ' After a failed write, the display is refreshed from the player so the bar shows the
            ' rate actually in effect.
            UpdateSpeedDisplay()
        End Try
    End Sub

    Private Sub btnResetPlaybackRate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnResetPlaybackRate.Click
        Try
            If cntPlayer IsNot Nothing Then
                ' Resets both rate and pitch; the display follows when the player raises its
                ' change events.
                cntPlayer.PlaybackControl.PlaySpeed.ResetPlaybackRate()
                cntPlayer.PlaybackControl.PlaySpeed.ResetPlaybackPitch()
            End If
        Catch exp As System.Threading.ThreadAbortException
            Throw exp
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while resetting the playback speed.", "{A2FB74C1-9A8F-4c94-9059-5C8DBA9777DF}")
        End Try
    End Sub

    Private Sub numRate_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numRate.ValueChanged
        Try
            If (cntPlayer IsNot Nothing) AndAlso (Not blUpdating) Then
                ' For a box value of 125 this gives a rate of 1.25, and the next step sets the
                ' pitch rate to 1 / 1.25 = 0.8.
                Dim val As Double = Convert.ToDouble(numRate.Value / 100)
                cntPlayer.PlaybackControl.PlaySpeed.PlaybackRate = val
                'setting the playback pitch to 1/rate will change the playback rate only. This a simple way to dynamically control the playback speed.
                cntPlayer.PlaybackControl.PlaySpeed.PlaybackPitchRate = 1 / val
            End If
        Catch exp As System.Threading.ThreadAbortException
            Throw exp
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while setting the playback rate from the numeric box.", "{9E47C0A3-52D1-4b8f-A6E2-1F3D8B7C4A90}")
            ' Both displays are refreshed because a failure may have come after the rate was set
            ' but before the pitch was.
            UpdateSpeedDisplay()
            UpdatePitchDisplay()
        End Try
    End Sub

    Private Sub trkPlaybackPitch_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trkPlaybackPitch.Scroll
        Try
            If (cntPlayer IsNot Nothing) AndAlso (Not blUpdating) Then
                ' Writes only the pitch rate; a bar value of 80 sets PlaybackPitchRate to 0.8 and
                ' leaves the playback rate unchanged.
                cntPlayer.PlaybackControl.PlaySpeed.PlaybackPitchRate = trkPlaybackPitch.Value / 100
            End If
        Catch exp As System.Threading.ThreadAbortException
            Throw exp
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while handling playback pitch scroll.", "{C410455D-A73E-44ae-9F99-E6A92017D974}")
        End Try
    End Sub

    Private Sub btnResetPlaybackPitch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnResetPlaybackPitch.Click
        Try
            If cntPlayer IsNot Nothing Then
                ' Resets only the pitch, unlike the rate reset button, which resets both.
                cntPlayer.PlaybackControl.PlaySpeed.ResetPlaybackPitch()
            End If
        Catch exp As System.Threading.ThreadAbortException
            Throw exp
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while resetting playback pitch.", "{0ABC6BE5-2338-463e-B3C3-552187000846}")
        End Try
    End Sub
#End Region

#Region "Player Event Handler"
    Private Sub OnPlaybackRateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' Wrapped so an error in the update is logged rather than passed back into the player
            ' that raised the event.
            UpdateSpeedDisplay()
        Catch exp As System.Threading.ThreadAbortException
            Throw exp
        Catch exp As Exception
            CvLog.RecordMessage(exp, "Error occurred while handling playback rate change event.", "{A2813B5A-87BD-4b16-B7A1-537D9B99F058}")
        End Try
    End Sub

    Private Sub OnPlaybackPitchChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Unlike the rate handler there is no wrapper here, but UpdatePitchDisplay logs its own
        ' ordinary errors.
        UpdatePitchDisplay()
    End Sub
#End Region
End Class
