' Lets the user view and change a player's navigation step, kept in
' cntPlayer.PlaybackControl.NaviSpeed as an accuracy (decimal places of seconds), a speed (the
' step in 100-nanosecond units) and a scale (a multiplier), and moves the playback position by
' that step on Ctrl and Ctrl+Shift keys. Control events write to NaviSpeed, and its change events,
' hooked in ConnectToPlayer, call the Update*Display methods, which rewrite the track bar, combo
' boxes and labels. The blUpdating flag is True while those methods write, so control events
' ignore changes the form makes itself. Closing the form unhooks the player's events.
Imports ElvaRia.Components.CommonFolder

''' <summary>
''' Adjusts the navigation speed of the player.
''' </summary>
''' <remarks></remarks>
Partial Friend Class frmNavigation
    Implements ICvPlayerController

    #Region " Public variables "

    Friend Const PREFERENCE_OPTION_ID As String = "{D8D6C207-B99B-4384-9861-9448D722614F}"

#End Region

    #Region " Private Members "

    ''' <summary>
    ''' Used to mark if there are any update in progress. Use to avoid re-entry
    ''' </summary>
    ''' <remarks></remarks>
    Private blUpdating As Boolean
    ''' <summary>
    ''' The main player
    ''' </summary>
    ''' <remarks></remarks>
    Private cntPlayer As PlayerControl.CvPlayer

    #End Region

    #Region " Properties "

    ''' <summary>
    ''' The player whose navigation speed is adjusted
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property MainPlayer() As PlayerControl.CvPlayer Implements ICvPlayerController.MainPlayer
        Get
            Return cntPlayer
        End Get
        Set(ByVal value As PlayerControl.CvPlayer)
            ' The setter goes through ConnectToPlayer, so assigning Nothing or a disposed player
            ' is ignored and the previous player stays connected. A valid player has the old
            ' player's handlers removed before its own are added.
            ConnectToPlayer(value)
        End Set
    End Property

    #End Region

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' ***************************************************************************************************
    ' ** Form level events
    ' ***************************************************************************************************
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    #Region " Form events "

    Private Sub frmNavigation_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' The flag is raised so that filling the lists and setting limits does not make the
            ' control handlers write back to the player. Each Update* method called below also
            ' sets the flag and clears it in its own Finally, so after the first of them returns
            ' the flag is already False. The outer setting therefore covers the two Initialize
            ' calls, and this Finally clears it even if one of them throws.
            blUpdating = True
            'Initialize the form text to be the application title
            Me.Text = String.Format("{0} - {1}", My.Application.Info.Title, "Adjust Navigation Speed")

            ' The limits are set before the speed display runs, because that display clamps the
            ' tick value into Minimum..Maximum.
            InitializeTrackBar()
            InitializeComboBox()

            ' The accuracy display goes first. It rebuilds the track bar for the current accuracy,
            ' so the speed display that follows rounds and clamps against matching limits.
            UpdateNavigationAccuracyDisplay()
            UpdateNavigationSpeedDisplay()
            UpdateNavigationSpeedScaleDisplay()
            UpdateDescription()
            UpdatePlayerStateDisplay()
        Catch ex As Exception
            ' A failure here is logged and the form still opens, with whatever the controls held
            ' when the exception was thrown.
            CvLog.RecordMessage(ex, "Error occurred while loading the adjust navigation speed form.", "{773CBB68-8AA0-43c1-A605-544DEE248046}")
        Finally
            blUpdating = False
        End Try
    End Sub

    ''' <summary>
    ''' Handles the window moved event, and then repaint the renderer
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frmNavigation_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LocationChanged
        Try
            'If the form moved, the renderer will have a drawing issue, perhaps a
            'DirectX display issue. Simply repaint the renderer can fix the problem
            If Not cntPlayer Is Nothing Then cntPlayer.RepaintRenderer()
        Catch ex As Exception
            'Ignore the error..., at most a small drawing issue
        End Try
    End Sub

    Private Sub frmNavigation_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' This removes the four player handlers, so the player no longer calls into the closed
            ' form. Any error is swallowed.
            DisconnectFromPlayer()
        Catch ex As Exception
            'We tried to close the external links.
        End Try
    End Sub

    ''' <summary>
    ''' Moves the playback position forward or backward by the navigation speed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frmNavigation_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Try
            If Not cntPlayer Is Nothing Then
                ' The four branches are exclusive by the Shift state and by key group, and Alt
                ' blocks them all. For example, with NavigationSpeed 10000000 (1 s) and scale 10,
                ' Ctrl+Right adds 10000000 and Ctrl+Shift+Right adds 100000000 (10 s).
                If e.Control And Not e.Shift And Not e.Alt And (e.KeyCode = Keys.Right Or e.KeyCode = Keys.OemPeriod Or e.KeyCode = Keys.C) Then
                    ' KeyPreview is on, so the form sees these keys before the focused control.
                    ' Ctrl alone moves by NavigationSpeed, and Ctrl+Shift moves by NavigationSpeed times the scale; Alt
                    ' cancels both.
                    cntPlayer.CurrentPositionIn100NanoSec += cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed
                ElseIf e.Control And e.Shift And Not e.Alt And (e.KeyCode = Keys.Right Or e.KeyCode = Keys.OemPeriod Or e.KeyCode = Keys.C) Then
                    cntPlayer.CurrentPositionIn100NanoSec += cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed * cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale
                ElseIf e.Control And Not e.Shift And Not e.Alt And (e.KeyCode = Keys.Left Or e.KeyCode = Keys.Oemcomma Or e.KeyCode = Keys.X) Then
                    ' The backward keys subtract the same amounts. Ctrl+Left with a 1 s step at
                    ' position 5000000 asks the player for -5000000.
                    cntPlayer.CurrentPositionIn100NanoSec -= cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed
                ElseIf e.Control And e.Shift And Not e.Alt And (e.KeyCode = Keys.Left Or e.KeyCode = Keys.Oemcomma Or e.KeyCode = Keys.X) Then
                    cntPlayer.CurrentPositionIn100NanoSec -= cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed * cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale
                End If
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling key down event.", "{C945C830-660A-45ba-AA74-8E2E212B2C3D}")
        End Try
    End Sub

    #End Region

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' ***************************************************************************************************
    ' ** User controls events
    ' ***************************************************************************************************
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    #Region " User controls events "

    Private Sub trkNavigationSpeed_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trkNavigationSpeed.Scroll, trkNavigationSpeedCopy.Scroll
        Try
            If Not cntPlayer Is Nothing AndAlso Not blUpdating Then
                ' Converts track bar ticks to 100-nanosecond units. One tick is 10^-accuracy
                ' seconds, which is 10000000 / 10^accuracy units. For example, accuracy 2 and
                ' Value 250 give 10000000 / 100 * 250 = 25000000 (2.5 s). The Value is always read
                ' from trkNavigationSpeed, whichever of the two bars raised the event.
                cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed = 10000000 / 10 ^ cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy * trkNavigationSpeed.Value
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while changing the navigation speed.", "{612E733B-65A9-419a-BDFF-2962754D95CD}")
        End Try
    End Sub

    Private Sub cmbNaviAccuracy_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cmbNaviAccuracy.KeyDown, cmbNaviAccuracyCopy.KeyDown
        Dim iValue As Integer = 0

        Try
            If Not cntPlayer Is Nothing AndAlso Not blUpdating Then
                ' Only a bare Return commits typed text. The text is parsed as an Integer and, if
                ' that succeeds, sent to the player, whose accuracy event then rebuilds the track
                ' bar and refreshes the displays. Text that does not parse is left in the box and
                ' has no effect.
                If Not e.Control And Not e.Shift And Not e.Alt Then
                    If e.KeyCode = Keys.Return Then
                        If Integer.TryParse(cmbNaviAccuracy.Text, iValue) Then
                            cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy = iValue
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling navigation accuracy combobox key down event.", "{F2BD5B0A-5A58-4f5c-BCB4-17644009FC38}")
        End Try
    End Sub

    Private Sub cmbNaviAccuracy_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbNaviAccuracy.SelectedIndexChanged, cmbNaviAccuracyCopy.SelectedIndexChanged
        Dim iValue As Integer = 0

        Try
            ' Picking an item commits at once. When an Update* method sets the Text, the change
            ' may raise this event, but blUpdating is True then, so the refresh does not loop back
            ' into the player.
            If Not cntPlayer Is Nothing AndAlso Not blUpdating AndAlso Integer.TryParse(cmbNaviAccuracy.Text, iValue) Then
                cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy = iValue
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling navigation accuracy combobox index changed event.", "{BC007803-3F8D-4584-8A88-DE39743A08B3}")
        End Try
    End Sub

    Private Sub cmbNavigationSpeed_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cmbNaviSpeed.KeyDown, cmbNaviSpeedCopy.KeyDown
        Dim iValue As Double = 0

        Try
            ' Unlike the accuracy box, Return commits here whatever modifier keys are held.
            If Not blUpdating AndAlso e.KeyCode = Keys.Return AndAlso Double.TryParse(cmbNaviSpeed.Text, iValue) Then
                ' The text is in seconds and NavigationSpeed is in 100-nanosecond units, e.g. "2.5" gives
                ' 25000000. The text is parsed with the current culture.
                cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed = 10000000 * iValue
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling navigation speed combobox key down event.", "{A40EE3ED-AEE7-4d3f-8CE2-E2DF2C8EE616}")
        End Try
    End Sub

    Private Sub cmbNavigationSpeed_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbNaviSpeed.SelectedIndexChanged, cmbNaviSpeedCopy.SelectedIndexChanged
        Dim iValue As Double = 0

        Try
            ' The listed items are whole seconds from 1 to 10, so picking "3" sets 30000000.
            If Not blUpdating AndAlso Double.TryParse(cmbNaviSpeed.Text, iValue) Then
                cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed = 10000000 * iValue
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling navigation speed combobox selected index changed event.", "{8BD901ED-0B1F-444c-9D70-F9608D05B325}")
        End Try
    End Sub

    Private Sub cmbNaviSpeedScale_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cmbNaviSpeedScale.KeyDown, cmbNaviSpeedScaleCopy.KeyDown
        Dim iValue As Integer = 0

        Try
            ' The scale must be a whole number. Typing "20" sets scale 20, so Ctrl+Shift then
            ' moves 20 times the speed, while "2.5" fails TryParse and is ignored.
            If Not blUpdating AndAlso Not cntPlayer Is Nothing AndAlso e.KeyCode = Keys.Return AndAlso Integer.TryParse(cmbNaviSpeedScale.Text, iValue) Then
                cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale = iValue
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling navigation scale combobox key down event.", "{34D88468-8ECD-482e-B30F-40332C7BB2B3}")
        End Try
    End Sub

    Private Sub cmbNaviSpeedScale_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbNaviSpeedScale.SelectedIndexChanged, cmbNaviSpeedScaleCopy.SelectedIndexChanged
        Dim iValue As Integer = 0

        Try
            ' Integer.TryParse makes picking an item behave the same as typing it and pressing
            ' Return.
            If Not blUpdating AndAlso Not cntPlayer Is Nothing AndAlso Integer.TryParse(cmbNaviSpeedScale.Text, iValue) Then
                cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale = iValue
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling navigation scale combobox selected index changed event.", "{8A671742-527D-44fb-B905-7A9D7926C9DA}")
        End Try
    End Sub

    Private Sub btnPlayerOrPause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPlayOrPause.Click
        Try
            ' Any state other than Playing leads to Play. The button's caption is not changed
            ' here; it follows the player's state event through UpdatePlayerStateDisplay.
            If Not cntPlayer Is Nothing Then
                'If they are playing, then pause it. If it was not playing, then play.
                If cntPlayer.State = PlayerControl.CvPlayer.PlayerState.Playing Then
                    cntPlayer.Pause()
                Else
                    cntPlayer.Play()
                End If
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while changing playback status.", "{2CB20836-6350-4d10-8ED8-69376A1C493F}")
        End Try
    End Sub

    Private Sub btnReset_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReset.Click
        Try
            'to set back to original value.
            cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy = CvConstants.NORMAL_NAVIGATION_SPEED_ACCURACY
            ' Accuracy is assigned before speed, so any refresh caused by the speed change already
            ' sees the default accuracy's limits and rounding.
            cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed = CvConstants.NORMAL_NAVIGATION_SPEED
            cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale = CvConstants.NORMAL_NAVIGATION_SPEED_SCALE
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while reset navigation speed.", "{32F88ECD-7451-428e-9D46-0BFE25DEE8E1}")
        End Try
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Try
            'To close time adjust form
            Close()
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while trying to close adjust navigation speed form.", "{7FB24D87-437D-4338-A5A0-74DE6036648E}")
        End Try
    End Sub

    #End Region

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' ***************************************************************************************************
    ' ** Player related events
    ' ***************************************************************************************************
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    #Region " Player related events "

    ''' <summary>
    ''' A new accuracy changes the track bar range, the tick value of the same speed, the rounding
    ''' of the shown seconds and the label unit. For that reason, the accuracy display (which
    ''' rebuilds the limits) runs before the speed display and the description.
    ''' </summary>
    Private Sub OnPlaybackNavigationAccuracyChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            UpdateNavigationAccuracyDisplay()
            UpdateNavigationSpeedDisplay()
            UpdateDescription()
        Catch ex As Threading.ThreadAbortException
            ' The abort is rethrown rather than logged as an ordinary error. The runtime raises a
            ' ThreadAbortException again at the end of any catch block that handles it.
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling navigation accuracy changed.", "{F4535F11-C43C-49bc-BFD3-8B2AAA0442FD}")
        End Try
    End Sub

    ''' <summary>
    ''' A speed change leaves the accuracy and the scale as they were, so only the speed controls
    ''' and the description text are refreshed.
    ''' </summary>
    Private Sub OnPlaybackNavigationChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            UpdateNavigationSpeedDisplay()
            UpdateDescription()
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling playback navigation changed event.", "{9953DE1E-4477-48f1-8764-2B820C5B58EF}")
        End Try
    End Sub

    ''' <summary>
    ''' The scale affects only its own box and the Ctrl+Shift figures in the description.
    ''' </summary>
    Private Sub OnPlaybackNavigationScaleChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            UpdateNavigationSpeedScaleDisplay()
            UpdateDescription()
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling navigation scale changed event.", "{B71F4896-E821-4dae-9713-4F0B057D1DDF}")
        End Try
    End Sub

    Private Sub OnPlayerStateChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If Not cntPlayer Is Nothing Then
                ' Playing and Paused keep the current position. Any other state except Stopped
                ' falls through without action.
                If cntPlayer.State = PlayerControl.CvPlayer.PlayerState.Playing OrElse cntPlayer.State = PlayerControl.CvPlayer.PlayerState.Paused Then
                    'Do nothing
                ElseIf cntPlayer.State = PlayerControl.CvPlayer.PlayerState.Stopped Then
                    ' Stopping rewinds the position to 0.
                    cntPlayer.CurrentPositionIn100NanoSec = 0
                Else
                    'Do nothing
                End If
            End If

            ' The button caption is refreshed for every state, including those the branches above
            ' leave alone.
            UpdatePlayerStateDisplay()
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling player state changed event.", "{ED64C1DB-2628-4b4a-96C7-2EF3594D8798}")
        End Try
    End Sub

    #End Region

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' ***************************************************************************************************
    ' ** Other functions
    ' ***************************************************************************************************
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    #Region " Private/Friend functionalities "

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' ** Player related procedures
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    #Region " Connect to player "

    ''' <summary>
    ''' To connect to the player and starts displaying the properties of the player.
    ''' </summary>
    ''' <param name="lpNewPlayer"></param>
    ''' <remarks></remarks>
    Private Sub ConnectToPlayer(ByVal lpNewPlayer As PlayerControl.CvPlayer) Implements ICvPlayerController.ConnectToPlayer
        ' Nothing or a disposed player is ignored, and the current connection stays untouched.
        If Not lpNewPlayer Is Nothing AndAlso Not lpNewPlayer.Disposed Then
            ' Unhooking first keeps the form tied to at most one player. Reconnecting the same
            ' player therefore removes and re-adds its handlers instead of subscribing them twice.
            DisconnectFromPlayer()

            'Set the player
            cntPlayer = lpNewPlayer

            'Add event handler to the player
            AddHandler cntPlayer.PlaybackControl.NaviSpeed.PlaybackNavigationAccuracyChanged, AddressOf OnPlaybackNavigationAccuracyChanged
            AddHandler cntPlayer.PlaybackControl.NaviSpeed.PlaybackNavigationSpeedChanged, AddressOf OnPlaybackNavigationChanged
            AddHandler cntPlayer.PlaybackControl.NaviSpeed.PlaybackNavigationSpeedScaleChanged, AddressOf OnPlaybackNavigationScaleChanged
            ' These handlers may be raised off the UI thread. Each Update* method they call checks
            ' InvokeRequired and re-posts itself through BeginInvoke.
            AddHandler cntPlayer.PlayerStateChanged, AddressOf OnPlayerStateChanged

        End If
    End Sub

    ''' <summary>
    ''' To disconnect from the player and stops displaying the properties of the player.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DisconnectFromPlayer() Implements ICvPlayerController.DisconnectFromPlayer
        ' RemoveHandler with the same AddressOf targets undoes each AddHandler from
        ' ConnectToPlayer. Clearing cntPlayer afterwards makes the handlers that check it do
        ' nothing.
        If Not cntPlayer Is Nothing Then
            'Remove the handlers added to the player
            RemoveHandler cntPlayer.PlayerStateChanged, AddressOf OnPlayerStateChanged
            RemoveHandler cntPlayer.PlaybackControl.NaviSpeed.PlaybackNavigationSpeedScaleChanged, AddressOf OnPlaybackNavigationScaleChanged
            RemoveHandler cntPlayer.PlaybackControl.NaviSpeed.PlaybackNavigationSpeedChanged, AddressOf OnPlaybackNavigationChanged
            RemoveHandler cntPlayer.PlaybackControl.NaviSpeed.PlaybackNavigationAccuracyChanged, AddressOf OnPlaybackNavigationAccuracyChanged

            cntPlayer = Nothing
        End If
    End Sub

    #End Region

    #Region " Viewer related procedures "

    ''' <summary>
    ''' To initialize the track bar.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeTrackBar()
        ' The limits are in ticks of 10^-accuracy seconds, so Maximum = 10 * 10^accuracy is always
        ' 10 seconds. SmallChange and LargeChange are 1% and 10% of the range, converted to
        ' Integer. For example, accuracy 2 gives Minimum 1, Maximum 1000, SmallChange 999/100 =
        ' 9.99, stored as 10, and LargeChange 99.9, stored as 100.
        Try
            'To set the minimum limit of the trackbar;
            'Minimum no. = 0.001 times of current accuracy value.
            'eg. if accuracy = 3, then minimum no. = 0.001 * 10 ^ 3 =0.001 * (1/0.001) = 1
            'eg. if accuracy = 2, then minimum no. = 0.001 * 10 ^ 2 =0.001 * (1/0.01) = 10
            'eg. if accuracy = 1, then minimum no. = 0.001 * 10 ^ 1 =0.001 * (1/0.1) = 100
            'eg. if accuracy = 0, then minimum no. = 0.001 * 10 ^ 0 =0.001 * (1/1) = 1000

            trkNavigationSpeed.Minimum = 0.001 * 10 ^ cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy

            ' Minimum is an Integer, so for accuracy 0, 1 or 2 the products 0.001, 0.01 and 0.1
            ' are stored as 0. Raising the Minimum to 1 makes the smallest step one tick. As a
            ' result, accuracy 0 to 3 all end with Minimum 1, and accuracy 4 gives 10.
            If trkNavigationSpeed.Minimum = 0 Then
                trkNavigationSpeed.Minimum = 1
            End If

            'To set the maximum limit of the trackbar;
            'Maximum no. = 10 times of current accuracy value
            'eg. if accuracy = 3, then maximum no. = 10 * 10 ^ 3 = (1/0.001) = 10000
            'eg. if accuracy = 2, then maximum no. = 10 * 10 ^ 2 = (1/0.01) = 1000
            'eg. if accuracy = 1, then maximum no. = 10 * 10 ^ 1 = (1/0.1) = 100
            'eg. if accuracy = 0, then maximum no. = 10 * 10 ^ 0 = (1/1) = 10
            trkNavigationSpeed.Maximum = 10 * 10 ^ cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy
            'To set the trackbar small change val, is to 1% of the differences of the trackbar min and max val 
            trkNavigationSpeed.SmallChange = (trkNavigationSpeed.Maximum - trkNavigationSpeed.Minimum) / 100
            'To set the trackbar big change val, is to 10% of the differences of the trackbar min and max val 
            trkNavigationSpeed.LargeChange = (trkNavigationSpeed.Maximum - trkNavigationSpeed.Minimum) / 10
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while initializing track bar.", "{D0865F19-6786-4911-86C8-8FFD0376C514}")
        End Try
    End Sub

    ''' <summary>
    ''' To initialize the combo boxes.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeComboBox()
        Dim lngSpeed As Long = 0
        Try
            'To add the item in cmbNavigationSpeed.
            'it will show from 1 to 10 according to the current accuracy value
            cmbNaviAccuracy.Items.Clear()
            ' The accuracy list covers the whole inclusive range between the two constants.
            For i As Integer = CvConstants.MIN_NAVIGATION_SPEED_ACCURACY To CvConstants.MAX_NAVIGATION_SPEED_ACCURACY
                cmbNaviAccuracy.Items.Add(i)
            Next

            ' Each list is cleared before filling, so another call does not double its items.
            cmbNaviSpeed.Items.Clear()
            ' The speed list holds whole seconds from 1 to 10. lngSpeed starts at 10000000 (one
            ' second in 100-nanosecond units), steps by 10000000 up to and including 100000000,
            ' and each value is divided back to seconds for display.
            lngSpeed = 10000000
            While lngSpeed <= 100000000
                cmbNaviSpeed.Items.Add(System.Math.Round(lngSpeed / 10000000, 3))
                lngSpeed = lngSpeed + 10000000.0
            End While

            cmbNaviSpeedScale.Items.Clear()
            ' The scale list holds 10, 20, ..., 100. Other integers can still be typed and
            ' committed with Return.
            For i As Integer = 1 To 10
                cmbNaviSpeedScale.Items.Add(10 * i)
            Next
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while initialize combobox.", "{BDC82DF8-62A6-483a-859E-4F17D059CB10}")
        End Try
    End Sub

    ''' <summary>
    ''' To update the navigation accuracy display value
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateNavigationAccuracyDisplay()
        Try
            If Not cntPlayer Is Nothing Then
                ' BeginInvoke queues this same method on the form's thread and returns at once.
                ' The controls therefore change after the caller has moved on, not before.
                If Me.InvokeRequired Then
                    Me.BeginInvoke(New ProcedureDelegate(AddressOf UpdateNavigationAccuracyDisplay))
                Else
                    Try
                        blUpdating = True

                        ' The limits depend on accuracy, so they are rebuilt here, before
                        ' UpdateNavigationSpeedDisplay clamps the tick value into them.
                        InitializeTrackBar()
                        cmbNaviAccuracy.Text = cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy
                        ' The unit label shows the size of one tick; for example, accuracy 2 shows
                        ' "(0.01 second)".
                        lblNaviAccuracyMeasurement.Text = String.Format("({0} second)", 10 ^ (-1 * cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy))
                    Catch ex As Exception
                        CvLog.RecordMessage(ex, "Error occurred while updating navigation accuracy.", "{53DA75E9-9927-4b74-87FF-7CDE577D378F}")
                    Finally
                        blUpdating = False
                    End Try
                End If
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while updating navigation accuracy.", "{175A14EC-FEC8-4452-9EBD-40327B7DAF6C}")
        End Try
    End Sub

    ''' <summary>
    ''' To update the navigation speed display value
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateNavigationSpeedDisplay()
        Try
            If Not cntPlayer Is Nothing Then
                If Me.InvokeRequired Then
                    Me.BeginInvoke(New ProcedureDelegate(AddressOf UpdateNavigationSpeedDisplay))
                Else
                    Dim iAccuracy As Integer = 0, iLogFigure As Integer = 0, iMinSpeed As Long = 0
                    Dim dblSpeed As Double = 0
                    Dim strSecunds As String = String.Empty

                    Try
                        blUpdating = True

                        ' This is the inverse of the Scroll formula, giving ticks: NavigationSpeed 30000000 at
                        ' accuracy 3 gives 3 * 1000 = 3000. The Double is rounded when it is
                        ' stored in the Integer.
                        iAccuracy = cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed / 10000000 * 10 ^ cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy
                        ' Setting Value outside Minimum..Maximum would throw, so it is clamped.
                        ' For example, 150000000 (15 s) at accuracy 2 is 1500 ticks, above the
                        ' maximum of 1000. The bar then shows 1000, while the player keeps 15 s.
                        If iAccuracy < trkNavigationSpeed.Minimum Then
                            trkNavigationSpeed.Value = trkNavigationSpeed.Minimum
                        ElseIf iAccuracy > trkNavigationSpeed.Maximum Then
                            trkNavigationSpeed.Value = trkNavigationSpeed.Maximum
                        Else
                            trkNavigationSpeed.Value = iAccuracy
                        End If

                        ' Rounded to the accuracy, e.g. NavigationSpeed 12345678 at accuracy 2 shows 1.23.
                        dblSpeed = System.Math.Round(cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed / 10000000, cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy)
                        cmbNaviSpeed.Text = dblSpeed

                        ' The plural is used only above 1, so exactly 1 shows "second".
                        If dblSpeed > 1 Then
                            strSecunds = "seconds"
                        Else
                            strSecunds = "second"
                        End If

                        ' Math.Log10(0.001) is -3, so the first branch is taken. The result is 3
                        ' digits when the scale is negative or the accuracy is below 3, and the
                        ' accuracy otherwise. For example, accuracy 2 gives 3 and accuracy 4 gives
                        ' 4.
                        iLogFigure = Math.Log10(0.001)
                        If iLogFigure < 0 Then
                            If cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale < 0 Then
                                iLogFigure = Convert.ToInt32(Math.Ceiling(New Decimal(Math.Abs(iLogFigure))))
                            Else
                                If Math.Abs(iLogFigure) > cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy Then
                                    iLogFigure = Convert.ToInt32(Math.Ceiling(New Decimal(Math.Abs(iLogFigure))))
                                Else
                                    iLogFigure = cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy
                                End If
                            End If
                        Else
                            iLogFigure = cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy
                        End If

                        ' Converts the Minimum tick back to 100-nanosecond units. For example,
                        ' accuracy 2 with Minimum 1 gives 10000000 / 100 * 1 = 100000, shown as
                        ' 0.01.
                        iMinSpeed = CLng(10000000 / 10 ^ cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy * trkNavigationSpeed.Minimum)
                        ' The upper bound is 10 rounded to the accuracy, which is always 10. With
                        ' accuracy 2 and a speed above 1 s, the label reads "seconds (0.01 - 10)".
                        lblNaviSpeedMeasurement.Text = String.Format("{0} ({1} - {2})", strSecunds, Math.Round((iMinSpeed / 10000000), iLogFigure), Math.Round(10.0, cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy))
                    Catch ex As Exception
                        ' The error is passed to the outer Catch, which logs it. The Finally below
                        ' clears blUpdating before that happens.
                        Throw ex
                    Finally
                        blUpdating = False
                    End Try
                End If
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while updating speed display.", "{882BCC37-8DFE-4816-82C6-477CA4A361DC}")
        End Try
    End Sub

    ''' <summary>
    ''' To update the navigation speed scale display value
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateNavigationSpeedScaleDisplay()
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New ProcedureDelegate(AddressOf UpdateNavigationSpeedScaleDisplay))
            Else
                Dim strTimes As String = String.Empty

                Try
                    blUpdating = True

                    ' Setting the Text may select the matching list item, which raises
                    ' SelectedIndexChanged. The raised flag keeps that event from writing back to
                    ' the player.
                    cmbNaviSpeedScale.Text = cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale

                    ' The plural is used only above 1; a scale of 1 or less shows "time".
                    If cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale > 1 Then
                        strTimes = "times"
                    Else
                        strTimes = "time"
                    End If
                    lblNaviSpeedScaleMeasurement.Text = String.Format("{0}", strTimes)
                Catch ex As Exception
                    Throw ex
                Finally
                    blUpdating = False
                End Try
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while updating navigation speed scale display.", "{9D014005-8B8C-4f35-9E0A-3595F33D3BFE}")
        End Try
    End Sub

    ''' <summary>
    ''' To update the description display
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateDescription()
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New ProcedureDelegate(AddressOf UpdateDescription))
            Else
                Dim iSpeedValue As Double = 0, iSpeedScaleValue As Double = 0
                Dim strSpeedSecunds As String = String.Empty, strSpeedScaleSecunds As String = String.Empty

                Try
                    blUpdating = True

                    ' The speed is rounded the same way as in the speed display, so both show the
                    ' same figure.
                    iSpeedValue = System.Math.Round(cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed / 10000000, cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy)
                    ' The scaled figure is computed from the already rounded speed. For example,
                    ' NavigationSpeed 15000000 at accuracy 0 rounds to 2 (Math.Round rounds halves
                    ' to even), so scale 10 is shown as 20, while Ctrl+Shift moves the player
                    ' 150000000 units (15 s).
                    iSpeedScaleValue = iSpeedValue * cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale

                    If iSpeedValue > 1 Then
                        strSpeedSecunds = "seconds"
                    Else
                        strSpeedSecunds = "second"
                    End If

                    If iSpeedScaleValue > 1 Then
                        strSpeedScaleSecunds = "seconds"
                    Else
                        strSpeedScaleSecunds = "second"
                    End If

                    ' The forward and backward lines use the same amounts, so each value and unit
                    ' is passed twice, once for each direction.
                    txtNavigationSpeedDescription.Text = String.Format("Press [Ctrl] + [->] / [.] / [C] will move {0} {1} forward;" & vbCrLf & _
                                                                       "Press [Ctrl] + [<-] / [,] / [X] will move {2} {3} backward." & vbCrLf & vbCrLf & _
                                                                       "Press [Ctrl] + [Shift] + [->] / [.] / [C] will move {4} {5} forward;" & vbCrLf & _
                                                                       "Press [Ctrl] + [Shift] + [<-] / [,] / [X] will move {6} {7} backward.", iSpeedValue, strSpeedSecunds, iSpeedValue, strSpeedSecunds, iSpeedScaleValue, strSpeedScaleSecunds, iSpeedScaleValue, strSpeedScaleSecunds)
                Catch ex As Exception
                    Throw ex
                Finally
                    blUpdating = False
                End Try
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while updating description.", "{C5F1D99C-2094-4602-8DC3-4FE4EAA6E1F7}")
        End Try
    End Sub

    ''' <summary>
    ''' To update the player state display value
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdatePlayerStateDisplay()
        Try
            If Not cntPlayer Is Nothing Then
                If Me.InvokeRequired Then
                    Me.BeginInvoke(New ProcedureDelegate(AddressOf UpdatePlayerStateDisplay))
                Else
                    ' Only Playing shows "Pause", matching btnPlayerOrPause_Click, which calls
                    ' Play for every other state.
                    If cntPlayer.State = PlayerControl.CvPlayer.PlayerState.Playing Then
                        btnPlayOrPause.Text = "Pause"
                    Else
                        btnPlayOrPause.Text = "Play"
                    End If
                End If
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while updating player state displaying.", "{4296D939-9B26-4608-9145-9A40C2D02B48}")
        End Try
    End Sub

    #End Region

    #End Region

#Region "Private delegates"

    ''' <summary>
    ''' This parameterless signature fits each Update* method, so they can pass themselves to
    ''' BeginInvoke.
    ''' </summary>
    Private Delegate Sub ProcedureDelegate()

#End Region

End Class
