' Lets the user change a connected player's playback rate and pitch and toggle play or pause. The
' form is bound to one CvPlayer at a time through MainPlayer and ConnectToPlayer, which subscribe
' to the player's rate, pitch and state events. Those events drive the Update*Display methods,
' which move to the UI thread and fit the player's values into the control ranges. User edits are
' written back to the player as control value / 100, and the blUpdating flag blocks those writes
' while the controls are being refreshed from the player. Closing the form removes the
' subscriptions.
Imports DorvoVel.PlayerControl

Friend Class frmPlayback
    Implements ICvPlayerController

    Friend Const PREFERENCE_OPTION_ID As String = "{913B53B8-7662-47d3-8C5E-8D097BCE6007}"

    ''' <summary>
    ''' True while the controls are being filled from the player's values. The change handlers check
    ''' it so that a refresh does not write its own rounded value back to the player.
    ''' </summary>
    Private blUpdating As Boolean
    ''' <summary>
    ''' The connected player, or Nothing. Every method that uses it checks for Nothing first.
    ''' </summary>
    Private cntPlayer As CvPlayer
    Friend Property MainPlayer As CvPlayer Implements ICvPlayerController.MainPlayer
        Get
            Return Me.cntPlayer
        End Get
        Set(value As CvPlayer)
            ' Goes through ConnectToPlayer, so assigning Nothing or a disposed player is ignored
            ' and the previous player stays connected.
            ConnectToPlayer(value)
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        blUpdating = False
        cntPlayer = Nothing
    End Sub

    ''' <summary>
    ''' Ignores Nothing or a disposed player. Otherwise it swaps the connection and attaches the
    ''' three handlers that DisconnectFromPlayer later removes.
    ''' </summary>
    Private Sub ConnectToPlayer(ByVal lpNewPlayer As CvPlayer) Implements ICvPlayerController.ConnectToPlayer
        If Not lpNewPlayer Is Nothing AndAlso Not lpNewPlayer.Disposed Then
            ' Detach from the old player before replacing it. Without this its handlers would stay
            ' attached, and it would keep updating this form and holding a reference to it.
            DisconnectFromPlayer()
            Me.cntPlayer = lpNewPlayer
            AddHandler Me.cntPlayer.PlaybackControl.PlaySpeed.PlaybackRateChanged, AddressOf OnPlaybackRateChanged
            AddHandler Me.cntPlayer.PlaybackControl.PlaySpeed.PlaybackPitchChanged, AddressOf OnPlaybackPitchChanged
            AddHandler Me.cntPlayer.PlayerStateChanged, AddressOf OnPlayerStateChanged
        End If
    End Sub

    ''' <summary>
    ''' AddressOf on the same method produces an equal delegate, so these RemoveHandler calls match
    ''' the AddHandler calls made in ConnectToPlayer. Calling this while no player is connected does
    ''' nothing.
    ''' </summary>
    Private Sub DisconnectFromPlayer() Implements ICvPlayerController.DisconnectFromPlayer
        If Not Me.cntPlayer Is Nothing Then
            RemoveHandler Me.cntPlayer.PlaybackControl.PlaySpeed.PlaybackRateChanged, AddressOf OnPlaybackRateChanged
            RemoveHandler Me.cntPlayer.PlaybackControl.PlaySpeed.PlaybackPitchChanged, AddressOf OnPlaybackPitchChanged
            RemoveHandler Me.cntPlayer.PlayerStateChanged, AddressOf OnPlayerStateChanged
            Me.cntPlayer = Nothing
        End If
    End Sub

    Private Sub InitializeTrackBar()
        Try
            ' The range is a percentage of normal speed, so a player value of 1.0 maps to 100. The
            ' range is the same as numRate's. The steps are computed as Double and converted to
            ' Integer: (162 - 38) / 100 = 1.24 becomes 1, and 124 / 10 = 12.4 becomes 12.
            trkPlaybackRate.Minimum = 38
            trkPlaybackRate.Maximum = 162
            trkPlaybackRate.SmallChange = (trkPlaybackRate.Maximum - trkPlaybackRate.Minimum) / 100
            trkPlaybackRate.LargeChange = (trkPlaybackRate.Maximum - trkPlaybackRate.Minimum) / 10

            trkPlaybackPitch.Minimum = 38
            trkPlaybackPitch.Maximum = 162
            trkPlaybackPitch.SmallChange = (trkPlaybackPitch.Maximum - trkPlaybackPitch.Minimum) / 100
            trkPlaybackPitch.LargeChange = (trkPlaybackPitch.Maximum - trkPlaybackPitch.Minimum) / 10
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' Each failure site logs with its own fixed identifier string. Setup then carries on
            ' with whatever ranges were already set.
            CvLog.RecordMessage(ex, "Error occurred while initializing track bar.", "{C2D8E279-4127-44b2-A885-265480C4B538}")
        End Try
    End Sub

    Private Sub InitializeNumericUpDown()
        Try
            numRate.Minimum = 38
            numRate.Maximum = 162
            ' For example, this shows "(38%  -  162%)".
            lblRateDescription.Text = String.Format("({0}%  -  {1}%)", numRate.Minimum, numRate.Maximum)
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while initializing numeric up down.", "{2A5FB374-FCD7-40fe-B427-E3289DA10A63}")
        End Try
    End Sub

    ''' <summary>
    ''' Reads PlaybackRate, scales it by 100 and limits it to each control's range. When called off
    ''' the UI thread, it queues itself through BeginInvoke and returns at once, so the update
    ''' happens later on the UI thread.
    ''' </summary>
    Private Sub UpdateSpeedDisplay()
        Dim lpBar As Int32 = Nothing
        Dim lpUD As Int32 = Nothing
        Try
            If Not Me.cntPlayer Is Nothing Then
                If Me.InvokeRequired Then
                    Me.BeginInvoke(New ProcedureDelegate(AddressOf UpdateSpeedDisplay))
                Else
                    Try
                        ' Set before any control changes because numRate.ValueChanged fires on
                        ' programmatic changes too. The Finally clears the flag even if an
                        ' assignment throws.
                        Me.blUpdating = True

                        ' Example: a rate of 1.25 gives 125, which is in range. A rate of 2.0
                        ' gives 200, so the bar is set to 162 while the player itself stays at
                        ' 2.0.
                        lpBar = Me.cntPlayer.PlaybackControl.PlaySpeed.PlaybackRate * 100
                        If lpBar < trkPlaybackRate.Minimum Then
                            trkPlaybackRate.Value = trkPlaybackRate.Minimum
                        ElseIf lpBar > trkPlaybackRate.Maximum Then
                            trkPlaybackRate.Value = trkPlaybackRate.Maximum
                        Else
                            trkPlaybackRate.Value = lpBar
                        End If

                        lpUD = Me.cntPlayer.PlaybackControl.PlaySpeed.PlaybackRate * 100
                        If numRate.Minimum > lpUD Then
                            numRate.Value = numRate.Minimum
                        ElseIf numRate.Maximum < lpUD Then
                            numRate.Value = numRate.Maximum
                        Else
                            numRate.Value = lpUD
                        End If
                    Catch ex As Exception
                        ' Re-thrown so the outer handler logs it. The Finally has already cleared
                        ' blUpdating by then.
                        Throw
                    Finally
                        Me.blUpdating = False
                    End Try
                End If
            End If
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while updating speed display.", "{D59B10F2-A3AE-4117-BC4F-990B9A402B5C}")
        End Try
    End Sub

    ''' <summary>
    ''' Works like UpdateSpeedDisplay, but only the bar is limited to its range. The label shows the
    ''' raw percentage, so a pitch of 1.7 puts the bar at 162 and the label at "170%".
    ''' </summary>
    Private Sub UpdatePitchDisplay()
        Dim lpBar As Int32 = Nothing
        Dim lpUD As Int32 = Nothing
        Try
            If Not Me.cntPlayer Is Nothing Then
                If Me.InvokeRequired Then
                    Me.BeginInvoke(New ProcedureDelegate(AddressOf UpdatePitchDisplay))
                Else
                    Try
                        Me.blUpdating = True

                        lpBar = Me.cntPlayer.PlaybackControl.PlaySpeed.PlaybackPitchRate * 100
                        If lpBar < trkPlaybackPitch.Minimum Then
                            trkPlaybackPitch.Value = trkPlaybackPitch.Minimum
                        ElseIf lpBar > trkPlaybackPitch.Maximum Then
                            trkPlaybackPitch.Value = trkPlaybackPitch.Maximum
                        Else
                            trkPlaybackPitch.Value = lpBar
                        End If

                        lpUD = Me.cntPlayer.PlaybackControl.PlaySpeed.PlaybackPitchRate * 100
                        lblPitchPct.Text = String.Format("{0}%", lpUD)

                    Catch ex As Threading.ThreadAbortException
                        Throw
                    Catch ex As Exception
                        Throw
                    Finally
                        Me.blUpdating = False
                    End Try
                End If
            End If
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while updating pitch display.", "{E5808728-8CC6-45df-93B3-C1A5D1BA21A5}")
        End Try
    End Sub

    ''' <summary>
    ''' The button reads "Pause" only while Playing. Paused, Stopped and Unknown all read "Play",
    ''' which matches the toggle in btnPlayOrPause_Click.
    ''' </summary>
    Private Sub UpdatePlayerStateDisplay()
        Try
            If Not Me.cntPlayer Is Nothing Then
                If Me.InvokeRequired Then
                    Me.BeginInvoke(New ProcedureDelegate(AddressOf UpdatePlayerStateDisplay))
                Else
                    If Me.cntPlayer.State = CvPlayer.PlayerState.Playing Then
                        btnPlayOrPause.Text = "Pause"
                    Else
                        btnPlayOrPause.Text = "Play"
                    End If
                End If
            End If
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while updating cntPlayer state displaying.", "{4296D939-9B26-4608-9145-9A40C2D02B48}")
        End Try
    End Sub


#Region " Form Control Events Handler "

    ''' <summary>
    ''' The ranges must be set before the Update calls, because those calls limit values against
    ''' them. The outer blUpdating matters mainly for InitializeNumericUpDown: changing Minimum or
    ''' Maximum can move numRate.Value and raise ValueChanged. Each Update method clears the flag in
    ''' its own Finally.
    ''' </summary>
    Private Sub frmPlayback_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Me.blUpdating = True
            Me.Text = My.Application.Info.Title & " - Adjust Playback Speed"
            InitializeTrackBar()
            InitializeNumericUpDown()
            UpdateSpeedDisplay()
            UpdatePitchDisplay()
            UpdatePlayerStateDisplay()
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while playback speed control form is being loaded.", "{5BDBB25D-BA4F-49bb-9FC4-3867E11B2316}")
        Finally
            Me.blUpdating = False
        End Try
    End Sub

    ''' <summary>
    ''' Asks the player to repaint its renderer whenever this form moves. Errors here are swallowed
    ''' without being logged.
    ''' </summary>
    Private Sub frmPlayback_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LocationChanged
        Try
            If Not cntPlayer Is Nothing Then cntPlayer.RepaintRenderer()
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unsubscribe so the player's events no longer reach a closed form.
    ''' </summary>
    Private Sub frmPlayback_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            DisconnectFromPlayer()
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while form closed.", "{FE9E59C1-CE49-4c06-B003-003246F063D5}")
        End Try
    End Sub

    ''' <summary>
    ''' Scroll is raised only by user interaction, not when Value is set in code. On failure the
    ''' display is refreshed from the player, so the bar does not keep a value the player never
    ''' took.
    ''' </summary>
    Private Sub trkPlaybackRate_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trkPlaybackRate.Scroll
        Try
            If Not cntPlayer Is Nothing Then
                If Not blUpdating Then
                    ' In VB, / on two Integers gives a Double, so a bar value of 125 becomes 1.25,
                    ' not 1.
                    cntPlayer.PlaybackControl.PlaySpeed.PlaybackRate = trkPlaybackRate.Value / 100
                End If
            End If
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling playback rate scroll.", "{6F3A2C81-5D47-4B9E-A1C2-7E84D0B93F15}")
            UpdateSpeedDisplay()
        End Try
    End Sub

    Private Sub btnResetPlaybackRate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnResetPlaybackRate.Click
        Try
            If Not cntPlayer Is Nothing Then
                ' Nothing is refreshed here. The controls change only when the player raises
                ' PlaybackRateChanged.
                cntPlayer.PlaybackControl.PlaySpeed.ResetPlaybackRate()
            End If
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while resetting the playback speed.", "{A2FB74C1-9A8F-4c94-9059-5C8DBA9777DF}")
        End Try
    End Sub

    ''' <summary>
    ''' Unlike Scroll, ValueChanged also fires for programmatic changes. The blUpdating check is
    ''' what stops UpdateSpeedDisplay from looping a value back into the player.
    ''' </summary>
    Private Sub numRate_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numRate.ValueChanged
        Try
            If Not cntPlayer Is Nothing Then
                If Not blUpdating Then
                    ' numRate.Value is Decimal, so 125 / 100 gives 1.25 before it is assigned to
                    ' the rate.
                    cntPlayer.PlaybackControl.PlaySpeed.PlaybackRate = numRate.Value / 100
                End If
            End If
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling playback rate value change.", "{B27E9D04-8C61-4F3A-9E58-2D1C6A7F40B9}")
            UpdateSpeedDisplay()
        End Try
    End Sub

    Private Sub trkPlaybackPitch_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trkPlaybackPitch.Scroll
        Try
            If Not cntPlayer Is Nothing Then
                If Not blUpdating Then
                    ' Same scaling as the rate bar: a bar value of 80 gives a pitch rate of 0.8.
                    cntPlayer.PlaybackControl.PlaySpeed.PlaybackPitchRate = trkPlaybackPitch.Value / 100
                End If
            End If
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling playback pitch scroll.", "{C410455D-A73E-44ae-9F99-E6A92017D974}")
        End Try
    End Sub

    Private Sub btnResetPlaybackPitch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnResetPlaybackPitch.Click
        Try
            If Not cntPlayer Is Nothing Then
                cntPlayer.PlaybackControl.PlaySpeed.ResetPlaybackPitch()
            End If
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while resetting playback pitch.", "{0ABC6BE5-2338-463e-B3C3-552187000846}")
        End Try
    End Sub

    ''' <summary>
    ''' Any state other than Playing, Unknown included, leads to Play. The button caption changes
    ''' later, through PlayerStateChanged, not here.
    ''' </summary>
    Private Sub btnPlayOrPause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPlayOrPause.Click
        Try
            If Not cntPlayer Is Nothing Then
                If cntPlayer.State = CvPlayer.PlayerState.Playing Then
                    cntPlayer.Pause()
                Else
                    cntPlayer.Play()
                End If
            End If
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while toogling play or pause.", "{12982747-90BC-4bea-8F0C-F648F94549C9}")
        End Try
    End Sub

    Private Sub btnResetAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnResetAll.Click
        Try
            If Not cntPlayer Is Nothing Then
                ' The controls follow only through the player's rate and pitch change events.
                cntPlayer.PlaybackControl.PlaySpeed.Reset()
            End If
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while resetting all.", "{70839DDC-EF64-423c-88B0-7C0F059CDC0B}")
        End Try
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Try
            ' Closing raises FormClosed, which disconnects from the player.
            Me.Close()
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while closing the form.", "{91CD325D-4342-41ba-A5AB-5696ACDF47A6}")
        End Try
    End Sub

#End Region


#Region " Player Events handler "

    ''' <summary>
    ''' May be raised on a player thread. UpdateSpeedDisplay does its own move to the UI thread.
    ''' </summary>
    Private Sub OnPlaybackRateChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            UpdateSpeedDisplay()
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling playback rate change event.", "{A2813B5A-87BD-4b16-B7A1-537D9B99F058}")
        End Try
    End Sub

    Private Sub OnPlaybackPitchChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' No Try is needed because UpdatePitchDisplay catches and logs its own errors.
        UpdatePitchDisplay()
    End Sub

    ''' <summary>
    ''' Only Stopped has an effect: the position is rewound to 0 so that the next Play starts from
    ''' the beginning. The Paused, Playing and Unknown branches do nothing. The rewind runs on
    ''' whichever thread raised the event, before the button refresh is moved to the UI thread.
    ''' </summary>
    Private Sub OnPlayerStateChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Not cntPlayer Is Nothing Then
                If cntPlayer.State = CvPlayer.PlayerState.Paused OrElse _
                   cntPlayer.State = CvPlayer.PlayerState.Playing Then
                ElseIf cntPlayer.State = CvPlayer.PlayerState.Stopped Then
                    cntPlayer.CurrentPositionIn100NanoSec = 0
                ElseIf cntPlayer.State = CvPlayer.PlayerState.Unknown Then
                End If
            End If
            UpdatePlayerStateDisplay()
        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling cntPlayer state changed event.", "{5BA78D39-D084-4566-B730-02B0A64571C1}")
        End Try
    End Sub

#End Region

#Region " Delegate "

    ''' <summary>
    ''' A parameterless Sub type, so that each Update method can pass itself to BeginInvoke and run
    ''' again on the UI thread.
    ''' </summary>
    Private Delegate Sub ProcedureDelegate()

#End Region

End Class
