Imports ElvaRia.Base.CommonFolder.LogFileHelper
Imports ElvaRia.Base.Trace

''' <summary>
''' Settings panel bound to one player. User edits are written straight to the player's NaviSpeed.
''' The controls are refreshed only on Load and from the player's change events, never from the edit
''' handlers themselves.
''' </summary>
Friend Class pnlNavigation
    Implements ICvPlayerController

#Region "Constants"

    Friend Const PREFERENCE_OPTION_ID As String = "{466E807D-092E-48e5-BCC6-92E2CBC15E76}"

#End Region

#Region "Private member variable"

    ''' <summary>
    ''' True while code fills the controls, so the SelectedIndexChanged and Scroll handlers ignore
    ''' the events those assignments raise and do not write the values back to the player. It is a
    ''' plain flag, not a count: every update method clears it in its Finally, even when called from
    ''' Load.
    ''' </summary>
    Private blUpdating As Boolean
    ''' <summary>
    ''' Nothing while no player is connected; most handlers exit early on that.
    ''' </summary>
    Private cntPlayer As PlayerControl.CvPlayer

#End Region

#Region "Private delegate"
    ''' <summary>
    ''' The parameterless signature lets each Update method post itself again to the UI thread.
    ''' </summary>
    Private Delegate Sub ProcedureDelegate()
#End Region

#Region "Public property"
    
    Friend Property MainPlayer() As PlayerControl.CvPlayer Implements ICvPlayerController.MainPlayer
        Set(ByVal lpNewPlayer As PlayerControl.CvPlayer)
            ' Nothing or a disposed player is ignored and the current connection stays. A player
            ' is dropped only through DisconnectFromPlayer.
            ConnectToPlayer(lpNewPlayer)
        End Set
        Get
            Return cntPlayer
        End Get
    End Property

#End Region

#Region "Constructor"
    Friend Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region "Control"

    ''' <summary>
    ''' Disconnecting first removes the old handlers, so reconnecting the same player does not add
    ''' them twice. Connecting does not refresh the controls.
    ''' </summary>
    Private Sub ConnectToPlayer(ByVal lpNewPlayer As PlayerControl.CvPlayer) Implements ICvPlayerController.ConnectToPlayer
        ' if the player exist
        If lpNewPlayer IsNot Nothing Then
            ' if the player not being disposed
            If Not lpNewPlayer.Disposed Then
                ' close the original player
                DisconnectFromPlayer()
                ' assign the new player
                cntPlayer = lpNewPlayer
                ' assign the events
                AddHandler cntPlayer.PlaybackControl.NaviSpeed.PlaybackNavigationAccuracyChanged, AddressOf OnPlaybackNavigationAccuracyChanged
                AddHandler cntPlayer.PlaybackControl.NaviSpeed.PlaybackNavigationSpeedChanged, AddressOf OnPlaybackNavigationChanged
                AddHandler cntPlayer.PlaybackControl.NaviSpeed.PlaybackNavigationSpeedScaleChanged, AddressOf OnPlaybackNavigationScaleChanged
            End If
        End If
    End Sub

    Private Sub DisconnectFromPlayer() Implements ICvPlayerController.DisconnectFromPlayer
        ' Handlers must be removed before the reference is cleared, or the player keeps raising
        ' them into this control after it is gone.
        If cntPlayer IsNot Nothing Then
            RemoveHandler cntPlayer.PlaybackControl.NaviSpeed.PlaybackNavigationSpeedScaleChanged, AddressOf OnPlaybackNavigationScaleChanged
            RemoveHandler cntPlayer.PlaybackControl.NaviSpeed.PlaybackNavigationSpeedChanged, AddressOf OnPlaybackNavigationChanged
            RemoveHandler cntPlayer.PlaybackControl.NaviSpeed.PlaybackNavigationAccuracyChanged, AddressOf OnPlaybackNavigationAccuracyChanged
            cntPlayer = Nothing
        End If
    End Sub

#End Region

#Region "Private method"

    ''' <summary>
    ''' Initialize the track bar to show the current speed.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeTrackBar()
        Try
            'Calculate the minimum and maximum value from the current accuracy level.
            trkNavigationSpeed.Minimum = 0.001 * (10 ^ cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy)

            ' Minimum is an Integer, so 0.001 * 10^accuracy rounds to 0 for accuracy 0 to 2.
            ' Forcing 1 keeps the track from offering a zero step. At accuracy 3 the minimum is 1;
            ' at 5 it is 100.
            If trkNavigationSpeed.Minimum = 0 Then trkNavigationSpeed.Minimum = 1

            ' One track unit is 10^-accuracy seconds. At accuracy 2 the range is 1 to 1000, that
            ' is 0.01 to 10 seconds, and rounding gives SmallChange 10 and LargeChange 100.
            trkNavigationSpeed.Maximum = 10 * (10 ^ cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy)
            trkNavigationSpeed.SmallChange = (trkNavigationSpeed.Maximum - trkNavigationSpeed.Minimum) / 100
            trkNavigationSpeed.LargeChange = (trkNavigationSpeed.Maximum - trkNavigationSpeed.Minimum) / 10

        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while initializing track bar.", "{D0865F19-6786-4911-86C8-8FFD0376C514}")
        End Try
    End Sub

    ''' <summary>
    ''' Initialize the combobox.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeComboBox()
        Dim lngSpeed As Long = 0
        Try
            'Add the accuracy list to combobox
            cmbNaviAccuracy.Items.Clear()

            ' Accuracy choices are 0 to 5 decimal places. At 5 the track maximum is 1000000.
            For myIndex As Integer = CvConstants.MIN_NAVIGATION_SPEED_ACCURACY To CvConstants.MAX_NAVIGATION_SPEED_ACCURACY
                cmbNaviAccuracy.Items.Add(myIndex)
            Next

            'Add the speed list to combobox
            cmbNaviSpeed.Items.Clear()

            For lngSpeed = 10000000 To 100000000 Step 10000000
                ' Yields whole seconds 1 to 10, counted in the same 10000000 units per second that
                ' the speed handlers use.
                cmbNaviSpeed.Items.Add(Math.Round(lngSpeed / 10000000, 3))
            Next

            'Add the scale list to combo box
            cmbNaviSpeedScale.Items.Clear()

            For myIndex As Integer = 1 To 10
                ' Scale choices are 10 to 100; other whole numbers can be typed.
                cmbNaviSpeedScale.Items.Add(10 * myIndex)
            Next
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while initialize combobox.", "{BDC82DF8-62A6-483a-859E-4F17D059CB10}")
        End Try
    End Sub

    Private Sub UpdateNavigationAccuracyDisplay()
        Try
            ' Checked again when a posted call runs, since the player may be disconnected in
            ' between.
            If cntPlayer Is Nothing Then Exit Sub

            ' Player events may arrive off the UI thread. BeginInvoke returns at once, and the
            ' posted call reads the player's values when it runs. Posted calls run in posting
            ' order, so the accuracy update stays ahead of the speed update.
            If InvokeRequired Then
                'Begin invoke the function
                BeginInvoke(New ProcedureDelegate(AddressOf UpdateNavigationAccuracyDisplay))
            Else
                Try
                    'Set the flag to true
                    blUpdating = True

                    'Update the track bar range and value
                    InitializeTrackBar()

                    ' Setting Text can select a matching item and raise SelectedIndexChanged;
                    ' blUpdating makes that handler ignore it.
                    cmbNaviAccuracy.Text = cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy
                    ' Accuracy 2 shows "(0.01 second)".
                    lblNaviAccuracyMeasurement.Text = String.Format("({0} second)", 10 ^ (-1 * cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy))

                Catch ex As Exception
                    CvLog.RecordMessage(ex, "Error occurred while updating navigation accuracy.", "{53DA75E9-9927-4b74-87FF-7CDE577D378F}")
                Finally
                    'Set the flag to false
                    blUpdating = False
                End Try
            End If

        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while updating navigation accuracy.", "{175A14EC-FEC8-4452-9EBD-40327B7DAF6C}")
        End Try
    End Sub

    ''' <summary>
    ''' Update the speed interface.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateNavigationSpeedDisplay()
        Try
            If cntPlayer Is Nothing Then Exit Sub

            If InvokeRequired Then
                'Begin invoke the function
                BeginInvoke(New ProcedureDelegate(AddressOf UpdateNavigationSpeedDisplay))
            Else

                Dim myPosition As Integer = 0
                Dim myDecPlace As Integer = 0
                Dim myMinimumSpeed As Long = 0
                Dim mySpeed As Double = 0
                Dim mySpeedMeasurement As String = String.Empty

                Try
                    'Set the flag to true
                    blUpdating = True

                    ' Same scale as the track: 5000000 at accuracy 2 is 0.5 s, which is position
                    ' 50.
                    myPosition = cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed / 10000000 * (10 ^ cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy)

                    ' Assigning a Value outside Minimum to Maximum throws, so an out-of-range
                    ' speed is pinned to an end of the track.
                    If myPosition < trkNavigationSpeed.Minimum Then
                        trkNavigationSpeed.Value = trkNavigationSpeed.Minimum
                    ElseIf myPosition > trkNavigationSpeed.Maximum Then
                        trkNavigationSpeed.Value = trkNavigationSpeed.Maximum
                    Else
                        trkNavigationSpeed.Value = myPosition
                    End If

                    ' Math.Round takes only 0 to 15 digits. 1234567 at accuracy 2 shows 0.12.
                    mySpeed = Math.Round(cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed / 10000000, cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy)
                    cmbNaviSpeed.Text = mySpeed

                    ' Only values above 1 take the plural, so 1 and 0.5 both read "second".
                    If mySpeed > 1 Then
                        mySpeedMeasurement = "seconds"
                    Else
                        mySpeedMeasurement = "second"
                    End If

                    '### 4.0.0.6 - Prevent exception occurred while doing the round off process
                    '=== START MODIFY ===
                    '10 ^ Cint(Math.Log10(0.001)) = 1/1000
                    myDecPlace = Math.Log10(0.001)
                    ' Log10(0.001) is -3, so this branch always runs. The minimum is shown with 3
                    ' decimals when accuracy is below 3 or the scale is negative, and otherwise
                    ' with as many decimals as the accuracy. Abs is needed because Math.Round
                    ' rejects a negative digit count.
                    If (myDecPlace < 0) Then
                        If cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale < 0 Then
                            myDecPlace = Math.Ceiling(Math.Abs(myDecPlace))
                        ElseIf (Math.Abs(myDecPlace) > cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy) Then
                            myDecPlace = Math.Ceiling(Math.Abs(myDecPlace))
                        Else
                            myDecPlace = cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy
                        End If
                    Else
                        myDecPlace = cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy
                    End If
                    '=== END MODIFY ===

                    'Convert the decimal position to long
                    myMinimumSpeed = CLng(10000000 / (10 ^ cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy) * trkNavigationSpeed.Minimum)
                    ' At accuracy 2 the minimum of 1 unit becomes 100000, giving "seconds (0.01 -
                    ' 10)". From accuracy 3 up the shown minimum is always 0.001.
                    lblNaviSpeedMeasurement.Text = String.Format("{0} ({1} - {2})", mySpeedMeasurement, Math.Round(myMinimumSpeed / 10000000, myDecPlace), Math.Round(10.0, cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy))

                Catch ex As Exception
                    ' Rethrown so the outer catch logs it; the Finally clears blUpdating first.
                    Throw ex
                Finally
                    'Set the flag to false
                    blUpdating = False
                End Try
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while updating speed display.", "{882BCC37-8DFE-4816-82C6-477CA4A361DC}")
        End Try
    End Sub

    ''' <summary>
    ''' Update the navigation speed scale interface.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateNavigationSpeedScaleDisplay()
        Try
            If InvokeRequired Then
                'Begin invoke the function
                BeginInvoke(New ProcedureDelegate(AddressOf UpdateNavigationSpeedScaleDisplay))
            Else

                Dim mySpeedScaleMeasurement As String = String.Empty

                Try
                    'Set the flag to true
                    blUpdating = True

                    ' Expects a connected player. With Nothing, the exception is logged by the
                    ' outer catch and the controls keep their old text.
                    cmbNaviSpeedScale.Text = cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale
                    If cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale > 1 Then
                        mySpeedScaleMeasurement = "times"
                    Else
                        mySpeedScaleMeasurement = "time"
                    End If

                    lblNaviSpeedScaleMeasurement.Text = String.Format("{0}", mySpeedScaleMeasurement)

                Catch ex As Exception
                    Throw ex
                Finally
                    'Set the flag to false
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
    ''' Update the description to user.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateDescription()
        Try
            If InvokeRequired Then
                'Begin invoke the function
                BeginInvoke(New ProcedureDelegate(AddressOf UpdateDescription))
            Else

                Dim mySpeed As Double = 0
                Dim myScaleSpeed As Double = 0
                Dim mySpeedMeasurement As String = String.Empty
                Dim myScaleSpeedMeasurement As String = String.Empty

                Try
                    'Set the flag to true
                    blUpdating = True

                    mySpeed = Math.Round(cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed / 10000000, cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy)
                    ' Built from the rounded speed, so the text can differ from the Ctrl+Shift
                    ' move, which uses the unrounded value. 1234567 at accuracy 2 and scale 10
                    ' reads 1.2 seconds but moves 12345670 units.
                    myScaleSpeed = mySpeed * cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale

                    If mySpeed > 1 Then
                        mySpeedMeasurement = "seconds"
                    Else
                        mySpeedMeasurement = "second"
                    End If

                    If myScaleSpeed > 1 Then
                        myScaleSpeedMeasurement = "seconds"
                    Else
                        myScaleSpeedMeasurement = "second"
                    End If

                    ' The key lists here must match pnlNavigation_KeyDown.
                    txtNavigationSpeedDescription.Text = String.Format("Press [Ctrl] + [->] / [.] / [C] will move {0} {1} forward;" & vbNewLine & _
                                                                       "Press [Ctrl] + [<-] / [,] / [X] will move {2} {3} backward." & vbNewLine & vbNewLine & _
                                                                       "Press [Ctrl] + [Shift] + [->] / [.] / [C] will move {4} {5} forward;" & vbNewLine & _
                                                                       "Press [Ctrl] + [Shift] + [<-] / [,] / [X] will move {6} {7} backward.", _
                                                                       mySpeed, mySpeedMeasurement, _
                                                                       mySpeed, mySpeedMeasurement, _
                                                                       myScaleSpeed, myScaleSpeedMeasurement, _
                                                                       myScaleSpeed, myScaleSpeedMeasurement)

                Catch ex As Exception
                    Throw ex
                Finally
                    'Set the flag to false
                    blUpdating = False
                End Try
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while updating description.", "{C5F1D99C-2094-4602-8DC3-4FE4EAA6E1F7}")
        End Try
    End Sub

#End Region

#Region "User control event"

    Private Sub pnlNavigation_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        ' Unhooks so the player holds no handlers into the disposed control.
        DisconnectFromPlayer()
    End Sub

    Private Sub pnlNavigation_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Try
            If cntPlayer Is Nothing Then Exit Sub

            ' Shift and Alt are excluded here so Ctrl+Shift reaches the scaled branch; any
            ' combination with Alt does nothing. The position counts 100-nanosecond units, the
            ' same units the speed handlers get by multiplying seconds by 10000000.
            If e.Control And (Not e.Shift And Not e.Alt) And (e.KeyCode = Keys.Right Or e.KeyCode = Keys.OemPeriod Or e.KeyCode = Keys.C) Then
                'If the ctrl is pressed

                'Do speed forward
                cntPlayer.CurrentPositionIn100NanoSec += cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed

            ElseIf e.Control And e.Shift And (Not e.Alt) And (e.KeyCode = Keys.Right Or e.KeyCode = Keys.OemPeriod Or e.KeyCode = Keys.C) Then
                'If the ctrl and shift is pressed

                'Do scale speed forward
                cntPlayer.CurrentPositionIn100NanoSec += (cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed * cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale)

            ElseIf e.Control And (Not e.Shift And Not e.Alt) And (e.KeyCode = Keys.Left Or e.KeyCode = Keys.Oemcomma Or e.KeyCode = Keys.X) Then
                'If the ctrl is pressed

                'Do speed backward
                cntPlayer.CurrentPositionIn100NanoSec -= cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed

            ElseIf e.Control And e.Shift And (Not e.Alt) And (e.KeyCode = Keys.Left Or e.KeyCode = Keys.Oemcomma Or e.KeyCode = Keys.X) Then
                'If the ctrl and shift is pressed

                'Do scale speed backward
                cntPlayer.CurrentPositionIn100NanoSec -= (cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed * cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale)

            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling key down event.", "{C945C830-660A-45ba-AA74-8E2E212B2C3D}")
        End Try
    End Sub

    Private Sub pnlNavigation_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            'Set the flag to true
            blUpdating = True

            'Set the title of the form 
            Me.Text = String.Format("{0} - {1}", My.Application.Info.Title, "Adjust Navigation Speed")

            ' Load expects the player to be connected already. Without one, this call and the
            ' scale and description updates only log errors, and the controls keep their designer
            ' values.
            InitializeTrackBar()

            'Load data into the combo box
            InitializeComboBox()

            'Update the view to show the navigation accuracy information
            UpdateNavigationAccuracyDisplay()

            'Update the view to show the navigation speed information
            UpdateNavigationSpeedDisplay()

            'Update the view to show the navigation scale speed
            UpdateNavigationSpeedScaleDisplay()

            'Update the description on how to use the navigation speed to the user
            UpdateDescription()
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while loading the adjust navigation speed form.", "{773CBB68-8AA0-43c1-A605-544DEE248046}")
        Finally
            'Set the flag to false
            blUpdating = False
        End Try
    End Sub

    Private Sub pnlNavigation_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LocationChanged
        Try
            If cntPlayer IsNot Nothing Then
                ' Errors from repainting are dropped without logging.
                cntPlayer.RepaintRenderer()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub trkNavigationSpeed_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles trkNavigationSpeed.Scroll
        Try
            If cntPlayer Is Nothing Then Exit Sub
            ' Value 150 at accuracy 2 gives 10000000 / 100 * 150 = 15000000, that is 1.5 s.
            If blUpdating Then Exit Sub

            cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed = 10000000 / (10 ^ cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy) * trkNavigationSpeed.Value
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while changing the navigation speed.", "{612E733B-65A9-419a-BDFF-2962754D95CD}")
        End Try
    End Sub

    Private Sub cmbNaviAccuracy_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cmbNaviAccuracy.KeyDown
        Dim myNewAccuracy As Integer = 0
        Try
            'Check whether the cntPlayer in nothing
            If cntPlayer Is Nothing Then Exit Sub

            'Check whether the UI is updating
            If blUpdating Then Exit Sub

            'Check whether the input is return key
            If e.Control Or e.Shift Or e.Alt Then Exit Sub
            ' Only a plain Return commits typed text. Picks from the list go through
            ' SelectedIndexChanged.
            If Not e.KeyCode = Keys.Return Then Exit Sub

            'Try to parse the input value 
            If Integer.TryParse(cmbNaviAccuracy.Text, myNewAccuracy) Then
                cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy = myNewAccuracy
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling navigation accuracy combobox key down event.", "{F2BD5B0A-5A58-4f5c-BCB4-17644009FC38}")
        End Try
    End Sub

    Private Sub cmbNaviAccuracy_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbNaviAccuracy.SelectedIndexChanged
        Dim myNewAccuracy As Integer = 0
        Try
            'Check whether the cntPlayer in nothing
            If cntPlayer Is Nothing Then Exit Sub

            'Check whether the UI is updating
            If blUpdating Then Exit Sub

            'Try to parse the input value 
            If Integer.TryParse(cmbNaviAccuracy.Text, myNewAccuracy) Then
                cntPlayer.PlaybackControl.NaviSpeed.NavigationAccuracy = myNewAccuracy
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling navigation accuracy combobox index changed event.", "{BC007803-3F8D-4584-8A88-DE39743A08B3}")
        End Try
    End Sub

    Private Sub cmbNavigationSpeed_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cmbNaviSpeed.KeyDown
        Dim myNewSpeed As Double = 0
        Try
            'Check whether the UI is updating
            If blUpdating Then Exit Sub

            'Check whether the input is return key
            If e.KeyCode <> Keys.Return Then Exit Sub

            'Try to parse the input value 
            If Double.TryParse(cmbNaviSpeed.Text, myNewSpeed) Then
                ' Double.TryParse follows the current culture's decimal separator; 1.5 becomes
                ' 15000000. Modifier keys are not excluded here, unlike in the accuracy box.
                cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed = 10000000 * myNewSpeed
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling navigation speed combobox key down event.", "{A40EE3ED-AEE7-4d3f-8CE2-E2DF2C8EE616}")
        End Try
    End Sub

    Private Sub cmbNavigationSpeed_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbNaviSpeed.SelectedIndexChanged
        Dim myNewSpeed As Double = 0
        Try
            'Check whether the UI is updating
            If blUpdating Then Exit Sub

            'Try to parse the input value 
            If Double.TryParse(cmbNaviSpeed.Text, myNewSpeed) Then
                cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeed = 10000000 * myNewSpeed
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling navigation speed combobox selected index changed event.", "{8BD901ED-0B1F-444c-9D70-F9608D05B325}")
        End Try
    End Sub

    Private Sub cmbNaviSpeedScale_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cmbNaviSpeedScale.KeyDown
        Dim myNewScale As Integer = 0
        Try
            'Check whether the UI is updating
            If blUpdating Then Exit Sub

            'Check whether the input is return key
            If e.KeyCode <> Keys.Return Then Exit Sub

            'Check whether the cntPlayer in nothing
            If cntPlayer Is Nothing Then Exit Sub

            'Try to parse the input value 
            If Integer.TryParse(cmbNaviSpeedScale.Text, myNewScale) Then
                ' Integer.TryParse rejects text such as 1.5, which leaves the scale unchanged.
                cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale = myNewScale
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling navigation scale combobox key down event.", "{34D88468-8ECD-482e-B30F-40332C7BB2B3}")
        End Try
    End Sub

    Private Sub cmbNaviSpeedScale_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbNaviSpeedScale.SelectedIndexChanged
        Dim myNewScale As Integer = 0
        Try
            'Check whether the UI is updating
            If blUpdating Then Exit Sub

            'Check whether the cntPlayer in nothing
            If cntPlayer Is Nothing Then Exit Sub

            'Try to parse the input value 
            If Integer.TryParse(cmbNaviSpeedScale.Text, myNewScale) Then
                cntPlayer.PlaybackControl.NaviSpeed.NavigationSpeedScale = myNewScale
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling navigation scale combobox selected index changed event.", "{8A671742-527D-44fb-B905-7A9D7926C9DA}")
        End Try
    End Sub

#End Region

#Region "Player event"

    ''' <summary>
    ''' Handler of the playback navigation accuracy changed event.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OnPlaybackNavigationAccuracyChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Accuracy goes first because it resets the track range that the speed update then clamps
        ' into.
        Try
            'Update the Navigation accuracy display
            UpdateNavigationAccuracyDisplay()

            'Update the view to show the navigation speed information
            UpdateNavigationSpeedDisplay()

            'Update the description on how to use the navigation speed to the user
            UpdateDescription()

        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling navigation accuracy changed.", "{F4535F11-C43C-49bc-BFD3-8B2AAA0442FD}")
        End Try
    End Sub

    ''' <summary>
    ''' Handler of the playback navigation changed event.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OnPlaybackNavigationChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            'Update the view to show the navigation speed information
            UpdateNavigationSpeedDisplay()

            'Update the description on how to use the navigation speed to the user
            UpdateDescription()

        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling playback navigation changed event.", "{9953DE1E-4477-48f1-8764-2B820C5B58EF}")
        End Try
    End Sub

    Private Sub OnPlaybackNavigationScaleChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try

            'Update the view to show the navigation scale speed
            UpdateNavigationSpeedScaleDisplay()

            'Update the description on how to use the navigation speed to the user
            UpdateDescription()

        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling navigation scale changed event.", "{B71F4896-E821-4dae-9713-4F0B057D1DDF}")
        End Try
    End Sub
#End Region

End Class
