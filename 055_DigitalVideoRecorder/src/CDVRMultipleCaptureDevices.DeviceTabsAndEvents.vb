' Runs the multi-tuner recorder form's device tabs, its tuner-settings and recording-folder
' dialogs, and the mouse and keyboard events of the step two (edit queue) and step three (optimise
' queue) list views. Clicking one of six tab picture boxes resets every flagged tuner icon through
' inactivecapturedevicetabs, then ActiveDeviceControl shows only the matching CDVRRecordControl in
' deviceControls. The two settings dialogs share one order: check AreTunersBusy, show the dialog,
' and on OK close and dispose this form, then call base.OpenDVRDelegate to reopen it. The list
' views share state with the rest of the class through fields such as lastClickedStep2LVI,
' TranscodingList and tooltips.
#Region "Imports"

Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Threading
Imports System.IO

Imports Microsoft.Win32
Imports OBLETRA
Imports OBLETRA.Base
Imports OBLETRA.Utility
Imports OBLETRA.CaptureTools
Imports OBLETRA.CaptureTools.DirectShowLib
Imports OBLETRA.ScreenMonitor
Imports System.ComponentModel
Imports OBLETRA.MediaEditor
Imports OBLETRA.MediaEditor.Utility
Imports OBLETRA.CaptureTools.CaptureUtility
Imports ElvaRia.DVDRIP.Base
Imports ElvaRia.CvControls
Imports OBLETRA.Components.DVRUtility
Imports System.Xml.Linq
Imports System.Management
Imports System.ServiceProcess
Imports ElvaRia.LiveCaptionSync
Imports OBLETRA.MediaEditor.EditQueue
Imports ElvaRia.Res

#End Region


Partial Public Class CDVRMultipleCaptureDevices
    Inherits Form

    ''' <summary>
    ''' Calls EnableInActiveTunerIcon for each allDevices entry whose Boolean value is True, keyed
    ''' by that entry's TunerFriendlyID. Nothing happens when allDevices is Nothing.
    ''' </summary>
    Private Sub inactivecapturedevicetabs()

        If Not IsNothing(allDevices) Then
            For Each action In allDevices.FindAll(Function(p1) p1.Value)
                EnableInActiveTunerIcon(action.Key.TunerFriendlyID)
            Next
        End If

        ' Pumps pending window messages so the icon changes are painted before the caller switches
        ' to the chosen device.
        System.Windows.Forms.Application.DoEvents()
    End Sub


#Region "Recording"
    ''' <summary>
    ''' Each of the six tab click handlers follows the same order: reset the icons first, then show
    ''' the device whose TunerFriendlyID equals the tab number. In this way tab 3 shows the control
    ''' with TunerFriendlyID 3.
    ''' </summary>
    Private Sub device1InActivePictureBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles device1InActivePictureBox.Click
        inactivecapturedevicetabs()
        ActiveDeviceControl(1)
    End Sub

    Private Sub device2InActivePictureBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles device2InActivePictureBox.Click
        inactivecapturedevicetabs()
        ActiveDeviceControl(2)

    End Sub

    Private Sub device3InActivePictureBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles device3InActivePictureBox.Click
        inactivecapturedevicetabs()
        ActiveDeviceControl(3)

    End Sub

    Private Sub device4InActivePictureBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles device4InActivePictureBox.Click
        inactivecapturedevicetabs()
        ActiveDeviceControl(4)
    End Sub

    Private Sub device5InActivePictureBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles device5InActivePictureBox.Click
        inactivecapturedevicetabs()
        ActiveDeviceControl(5)
    End Sub

    Private Sub device6InActivePictureBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles device6InActivePictureBox.Click
        inactivecapturedevicetabs()
        ActiveDeviceControl(6)

    End Sub

    ''' <summary>
    ''' Makes exactly the controls with a matching TunerFriendlyID visible and hides every other
    ''' one, so there is no visible device when no control carries the ID. The active icon is set
    ''' after the other icons were reset.
    ''' </summary>
    Private Sub ActiveDeviceControl(ByVal tunerFriendlyID As Byte)
        For Each deviceControl As CDVRRecordControl In deviceControls
            deviceControl.Visible = (deviceControl.TunerFriendlyID = tunerFriendlyID)
        Next

        EnableActiveTunerIcon(tunerFriendlyID)
    End Sub


#End Region

#Region "Tuner Settings"
    Private Sub VideoSettingsLinkLabel_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles VideoSettingsLinkLabel.LinkClicked

        ' The menu opens at offset (1, 20) from the link label, just below it. The same position
        ' is used by the right-click handler further down.
        If Not IsNothing(VideoSettingsContextMenu) Then
            VideoSettingsContextMenu.Show(VideoSettingsLinkLabel, New Point(1, 20))
        End If

    End Sub

    ''' <summary>
    ''' Opens the tuner settings dialog, but only when no tuner is busy. After OK it stops the
    ''' previews of the flagged tuners and restarts the whole form so that the new tuner set is
    ''' loaded.
    ''' </summary>
    Private Sub ShowDevicesSettings(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sMsg As String = Nothing
        ' AreTunersBusy leaves a list of the tasks still to finish in sMsg, and that list is
        ' appended to the warning shown to the user.
        If AreTunersBusy(True, sMsg) Then
            MsgBox("The ElvaRia Digital Video Recorder has detected that tuners are busy. Please complete following tasks before continuing to make changes in Tuner Settings:" + vbNewLine + vbNewLine + sMsg.TrimEnd, MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
            Return
        End If

        ' The dialog receives only the tuner actions, the Key of each entry; the Boolean flags are
        ' not passed to it.
        Dim tunerActions As New List(Of XmlDVRTunerAction)

        For Each action In allDevices
            tunerActions.Add(action.Key)
        Next

        Dim settingsForm As DevicesSettingsForm = New DevicesSettingsForm(tunerActions)

        If settingsForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' The list is copied before GetEnabledTuners runs, so the snapshot still holds the
            ' entries as they were when the dialog opened.
            Dim origAllDevices As List(Of KeyValuePair(Of XmlDVRTunerAction, Boolean)) = New List(Of KeyValuePair(Of XmlDVRTunerAction, Boolean))(allDevices.ToList)

            GetEnabledTuners()

            ' Logs each current entry's position in the snapshot. IndexOf uses KeyValuePair
            ' equality, so an entry whose key or flag changed logs -1.
            For Each kv In allDevices
                Dim idx As Integer = origAllDevices.IndexOf(kv)
                Log(idx.ToString)
            Next

            ' The flagged entries are reduced to their TunerFriendlyIDs, so the controls can be
            ' matched by ID and not by object.
            Dim stopToRestartDevices As List(Of KeyValuePair(Of XmlDVRTunerAction, Boolean)) = allDevices.FindAll(Function(tunerKV) tunerKV.Value = True)
            Dim stopToRestartsAllDevices As New List(Of Integer)

            For Each tunerKV In stopToRestartDevices
                stopToRestartsAllDevices.Add(tunerKV.Key.TunerFriendlyID)
            Next

            For Each deviceControl As CDVRRecordControl In deviceControls
                If stopToRestartsAllDevices.Contains(deviceControl.TunerFriendlyID) Then
                    ' Previews must be stopped before this form is disposed and reopened.
                    deviceControl.StopTunerPreviewing()
                End If
            Next

            settingsForm.Close()
            settingsForm.Dispose()

            ' The form is closed and disposed before OpenDVRDelegate runs, so the new instance is
            ' built from the settings that were just saved.
            Me.Close()
            Me.Dispose()
            base.OpenDVRDelegate()
        End If


    End Sub

    ''' <summary>
    ''' Changes the recording folder only when no tuner is busy and the recording service could be
    ''' stopped. If either condition fails, the tasks are listed to the user. After OK it deletes
    ''' the log file and restarts the form.
    ''' </summary>
    Private Sub showRecordingFolderSettings(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim canContinue As Boolean = True
        Dim sMsg As String = ""
        Dim isBusy As Boolean = AreTunersBusy(True, sMsg)
        If Not isBusy Then
            Dim scm As CDVRServiceController = Nothing
            Try
                ' Every device control subscribes to the controller's service-stop event, so each
                ' control can react while the service is being stopped.
                scm = New CDVRServiceController("")

                For Each deviceControl As CDVRRecordControl In deviceControls
                    AddHandler scm.EventDVRServiceStop, AddressOf deviceControl.OnEventDVRServiceStop
                Next

                ' A False result keeps the folder dialog from opening and adds a stop-the-service
                ' task to the message.
                If Not scm.CheckAndStopDVRRecordingService() Then
                    canContinue = False
                    sMsg &= String.Format(" - Stop the {0}.", "ElvaRia DVR Recording Service") & vbNewLine & vbNewLine
                End If

                'Needs to close the dialog
                scm.CloseLoadScreen()

            Catch ex As Exception
                LogException(ex)
                ' The service state is unknown, so the folder is not changed and the load screen
                ' is closed.
                canContinue = False
                sMsg &= String.Format(" - Stop the {0}.", "ElvaRia DVR Recording Service") & vbNewLine & vbNewLine
                ' Closing the load screen has its own Try, so a second failure is only logged and
                ' does not hide the first one.
                If Not IsNothing(scm) Then
                    Try
                        scm.CloseLoadScreen()
                    Catch ex2 As Exception
                        LogException(ex2)
                    End Try
                End If
            Finally
                ' The handlers are removed in Finally on every path, so the controller no longer
                ' calls into the device controls after this method.
                If Not IsNothing(scm) Then
                    For Each deviceControl As CDVRRecordControl In deviceControls
                        RemoveHandler scm.EventDVRServiceStop, AddressOf deviceControl.OnEventDVRServiceStop
                    Next
                End If
            End Try

        End If

        ' When isBusy is True, sMsg holds the tasks from AreTunersBusy. When only the service stop
        ' failed, sMsg holds just the service line.
        If canContinue And Not isBusy Then
            Dim WorkingDirectoryForm As CDVRWorkingDirectoryForm = New CDVRWorkingDirectoryForm
            Dim result As DialogResult
            result = WorkingDirectoryForm.ShowDialog()

            If result = Windows.Forms.DialogResult.OK Then
                MsgBox("The ElvaRia Digital Video Recorder will now restart.", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
                WorkingDirectoryForm.Close()
                WorkingDirectoryForm.Dispose()

                Me.Close()
                ' The log file is removed after the form is closed and before it is disposed.
                ' RemoveLogFile ignores any error.
                RemoveLogFile()
                Me.Dispose()
                base.OpenDVRDelegate()
            End If
        Else
            ' One warning covers both failure cases. TrimEnd removes the trailing blank lines left
            ' by each task entry.
            MsgBox("The ElvaRia Digital Video Recorder has detected that tuners are busy. Please complete following tasks before continuing to change recording folder of the ElvaRia Digital Video Recorder:" + vbNewLine + vbNewLine + sMsg.TrimEnd, MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
        End If

    End Sub

#End Region

#Region "ListView Events"
    ''' <summary>
    ''' The twelve enter and leave handlers below only switch the form cursor. A tab image shows a
    ''' hand cursor while the mouse is over it and the default cursor once it leaves.
    ''' </summary>
    Private Sub device1InActivePictureBox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        device1InActivePictureBox.MouseEnter
        Cursor = Cursors.Hand
    End Sub

    Private Sub device1InActivePictureBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        device1InActivePictureBox.MouseLeave
        Cursor = Cursors.Default
    End Sub

    Private Sub device2InActivePictureBox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        device2InActivePictureBox.MouseEnter
        Cursor = Cursors.Hand
    End Sub

    Private Sub device2InActivePictureBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        device2InActivePictureBox.MouseLeave
        Cursor = Cursors.Default
    End Sub

    Private Sub device3InActivePictureBox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        device3InActivePictureBox.MouseEnter
        Cursor = Cursors.Hand
    End Sub

    Private Sub device3InActivePictureBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        device3InActivePictureBox.MouseLeave
        Cursor = Cursors.Default
    End Sub

    Private Sub device4InActivePictureBox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        device4InActivePictureBox.MouseEnter
        Cursor = Cursors.Hand
    End Sub

    Private Sub device4InActivePictureBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        device4InActivePictureBox.MouseLeave
        Cursor = Cursors.Default
    End Sub

    Private Sub device5InActivePictureBox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        device5InActivePictureBox.MouseEnter
        Cursor = Cursors.Hand
    End Sub

    Private Sub device5InActivePictureBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        device5InActivePictureBox.MouseLeave
        Cursor = Cursors.Default
    End Sub

    Private Sub device6InActivePictureBox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        device6InActivePictureBox.MouseEnter
        Cursor = Cursors.Hand
    End Sub

    Private Sub device6InActivePictureBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        device6InActivePictureBox.MouseLeave
        Cursor = Cursors.Default
    End Sub


    ''' <summary>
    ''' Alt+D flips useDirectShowEditor each time it is pressed and reports which editor mode is now
    ''' in effect. The key press is not marked handled.
    ''' </summary>
    Private Sub CDVRMultipleCaptureDevices_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.Alt And e.KeyCode = Keys.D Then
            If useDirectShowEditor = False Then
                useDirectShowEditor = True
                MsgBox("ElvaRia Video Editor 1.5 Mode Enabled", MsgBoxStyle.Information, Me.Text)
            Else
                useDirectShowEditor = False
                MsgBox("ElvaRia Video Editor 1.4 Mode Enabled", MsgBoxStyle.Information, Me.Text)
            End If
        End If
    End Sub

    'Takes into account a form move to update the overlay windows on devices that have Overlay turned on
    Private Sub CDVRMultipleCaptureDevices_LocationChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LocationChanged
        ' currentTabpageIndex is used directly as an index into deviceControls. Only that one
        ' control's preview is repainted.
        If (deviceControls IsNot Nothing) AndAlso (deviceControls.Count <> 0) Then
            deviceControls(currentTabpageIndex).RepaintPreviewWindow()
        End If

    End Sub

    ''' <summary>
    ''' Keeps one ToolTip per device in tooltips, where device number N uses slot N-1 (device 3 uses
    ''' slot 2). The same text goes on both the active and the inactive picture box of that device.
    ''' </summary>
    Private Sub UpdateTooltipContent(ByVal captureDeviceInstance As Integer, ByVal content As String)
        Try
            Dim idx As Integer = captureDeviceInstance - 1

            'Setup the tooltips if they havent
            If tooltips(idx) Is Nothing Then
                tooltips(idx) = New ToolTip()
            Else
                ' RemoveAll clears the old text before the new text is set, so a reused ToolTip
                ' never shows stale content.
                tooltips(idx).RemoveAll()
            End If

            ' A number outside 1 to 6 matches no case, so no text is set. Any exception, such as
            ' an index beyond the array, is swallowed.
            Select Case captureDeviceInstance
                Case 1
                    tooltips(idx).SetToolTip(device1ActivePictureBox, content)
                    tooltips(idx).SetToolTip(device1InActivePictureBox, content)
                    tooltips(idx).InitialDelay = 100
                Case 2
                    tooltips(idx).SetToolTip(device2ActivePictureBox, content)
                    tooltips(idx).SetToolTip(device2InActivePictureBox, content)
                    tooltips(idx).InitialDelay = 100
                Case 3
                    tooltips(idx).SetToolTip(device3ActivePictureBox, content)
                    tooltips(idx).SetToolTip(device3InActivePictureBox, content)
                    tooltips(idx).InitialDelay = 100
                Case 4
                    tooltips(idx).SetToolTip(device4ActivePictureBox, content)
                    tooltips(idx).SetToolTip(device4InActivePictureBox, content)
                    tooltips(idx).InitialDelay = 100
                Case 5
                    tooltips(idx).SetToolTip(device5ActivePictureBox, content)
                    tooltips(idx).SetToolTip(device5InActivePictureBox, content)
                    tooltips(idx).InitialDelay = 100
                Case 6
                    tooltips(idx).SetToolTip(device6ActivePictureBox, content)
                    tooltips(idx).SetToolTip(device6InActivePictureBox, content)
                    tooltips(idx).InitialDelay = 100
            End Select
        Catch ex As Exception
        End Try
    End Sub


#End Region

#Region "OnEventDVBTChannelScanRequest"

    'This event will fire when needs to autoscan channels for a dvbt tuner
    'It will check if other tuners may be affected and will ask the user
    Private Sub OnEventDVBTChannelScanRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Requests whose sender is the form itself are ignored. Each device control is asked
        ' through ContinueToScanChannel whether the scan may go ahead.
        If sender IsNot Me Then
            Dim requestingControl As CDVRRecordControl = sender
            Dim strMsg As String = String.Empty
            For Each ctrl As CDVRRecordControl In deviceControls
                Dim msg As String = String.Empty
                If Not ctrl.ContinueToScanChannel(msg) Then
                    ' Every control that refuses adds its own message, so the user sees all
                    ' blocking tasks together.
                    strMsg += msg
                End If
            Next
            If Not strMsg.Equals(String.Empty) Then
                MsgBox(String.Format("The ElvaRia Digital Video Recorder has detected that tuners are busy. Please complete following tasks before continuing to scan {0} channels.", "Freeview (DVBT)") + vbNewLine + vbNewLine + strMsg, MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
            Else
                ' The scan is only started through DVBTChannelScanInit when no control refused,
                ' that is, when the collected text is empty.
                RaiseEvent DVBTChannelScanInit(Me, EventArgs.Empty)
            End If
        End If
    End Sub

#End Region

#Region "Step Three Events"

    ''' <summary>
    ''' While the list view has no focus it would not show its selection. This handler paints the
    ''' first selected item in highlight colors by hand and remembers it in lastClickedStep2LVI.
    ''' </summary>
    Private Sub step2ListView_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles step2ListView.LostFocus
        Try
            If step2ListView.SelectedItems.Count < 1 Then Return

            lastClickedStep2LVI = DirectCast(sender, ListView).SelectedItems(0)
            lastClickedStep2LVI.BackColor = CV247Utility.Instance().GetDVRBackColorListViewHighlight()
            lastClickedStep2LVI.ForeColor = SystemColors.Window

            ' Only the item's bounds are invalidated, so just that row is repainted with the new
            ' colors.
            step2ListView.Invalidate(lastClickedStep2LVI.Bounds)

            lastClickedStep2LVI.EnsureVisible()
        Catch ex As Exception
            Log("Encountered an exception in step2ListView_LostFocus" & vbNewLine & ex.ToString)
        End Try
    End Sub

    Private Sub step2ListView_Click(ByVal sender As Object, ByVal e As EventArgs) Handles step2ListView.Click
        Try
            ' A click removes the hand-painted highlight that LostFocus added, before the list
            ' view's own selection drawing takes over again.
            UnHighlightStep2LVI()
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

    Private Sub step2ListView_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles step2ListView.DoubleClick
        Try
            If step2ListView.SelectedItems.Count < 1 Then Return

            Me.Cursor = Cursors.WaitCursor

            ' Opens the editor for the first selected item only. The wait cursor is reset only
            ' when beginEditItemProcess returns normally.
            beginEditItemProcess(DirectCast(sender, ListView).SelectedItems(0))

            Me.Cursor = Cursors.Default
        Catch ex As Exception
            Log("Encountered an exception in step2ListView_DoubleClick")
        End Try
    End Sub

    Private Sub step2ListView_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles step2ListView.DragOver
        ' Every drag over the list is accepted as a move. The contents are checked only in
        ' DragDrop.
        e.Effect = DragDropEffects.Move
    End Sub

    Private Sub step2ListView_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles step2ListView.DragDrop
        Try
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim droppedFiles As Array = DirectCast(e.Data.GetData(DataFormats.FileDrop), Array)

                ' Paths that do not exist as files, such as folders, are skipped without a
                ' message. Files with an accepted video extension are added as external items.
                For Each element As String In droppedFiles
                    If IO.File.Exists(element) Then
                        If CV247Utility.Instance().IsExternalVideoFileInDVRCaptureFolder(element) Then
                            Log("Detected draging a file from capture folder: [" + element + "]")
                            MsgBox("The ElvaRia Digital Video Recorder does not allow to drag files from the capturing folder.", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                            ' One file from the capture folder aborts the rest of the drop. Files
                            ' already added from the same drop stay, and UpdateLocalSpace is not
                            ' called.
                            Exit Sub
                        End If

                        Dim myVideoInfo As IO.FileInfo = New IO.FileInfo(element)
                        If PlaybackInfo.IsValidCVVideo(myVideoInfo.Extension) Then
                            addVideoFileToEditQueue("External", element, myVideoInfo.Name, False, True, New Date, True)
                        Else
                            MsgBox("This file is not of a video format accepted by the ElvaRia Digital Video Recorder.", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
                        End If
                    End If
                Next

                UpdateLocalSpace()
            End If
        Catch ex As Exception
            Log("Encountered an exception in step2ListView_DragDrop" & vbNewLine & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Although named KeyDown, this handler runs on KeyUp. Delete removes items, Return edits the
    ''' first selected item, and Ctrl with a digit auto-chapters every selected item.
    ''' </summary>
    Private Sub step2ListView_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles step2ListView.KeyUp
        Try
            If e.KeyCode = Keys.Delete Then
                e.Handled = True
                removeEditItem(sender, Nothing)
            End If

            If e.KeyCode = Keys.Return Then
                e.Handled = True
                If step2ListView.SelectedItems.Count > 0 Then
                    Me.Cursor = Cursors.WaitCursor

                    beginEditItemProcess(step2ListView.SelectedItems(0))

                    Me.Cursor = Cursors.Default
                End If
            End If

            If e.Control Then
                ' The chapter count defaults to 5. It changes only when Control is the sole
                ' modifier and the key is 1 to 9. For example, Ctrl+3 gives 3, while Ctrl+Shift+3
                ' or Ctrl+A keeps 5 and still runs the chaptering.
                Dim chapterAmount As Integer = 5

                Select Case e.Modifiers
                    Case Keys.Control
                        If e.KeyCode = Keys.D1 Then
                            chapterAmount = 1
                        ElseIf e.KeyCode = Keys.D2 Then
                            chapterAmount = 2
                        ElseIf e.KeyCode = Keys.D3 Then
                            chapterAmount = 3
                        ElseIf e.KeyCode = Keys.D4 Then
                            chapterAmount = 4
                        ElseIf e.KeyCode = Keys.D5 Then
                            chapterAmount = 5
                        ElseIf e.KeyCode = Keys.D6 Then
                            chapterAmount = 6
                        ElseIf e.KeyCode = Keys.D7 Then
                            chapterAmount = 7
                        ElseIf e.KeyCode = Keys.D8 Then
                            chapterAmount = 8
                        ElseIf e.KeyCode = Keys.D9 Then
                            chapterAmount = 9
                        End If
                End Select

                e.Handled = True

                Dim counter As Integer = 0

                Me.Cursor = Cursors.WaitCursor
                ' The loop re-reads SelectedItems on each pass. A failure on one item is swallowed
                ' so the remaining items are still chaptered.
                While step2ListView.SelectedItems.Count > counter
                    Try
                        autoChapterEdit(step2ListView.SelectedItems(counter).Tag, chapterAmount)
                    Catch ex As Exception
                    End Try
                    counter += 1
                    ' The wait cursor is set again after each item, and DoEvents keeps the window
                    ' responsive during a long batch.
                    Me.Cursor = Cursors.WaitCursor
                    Cursor.Show()
                    Application.DoEvents()
                End While

                ' After all items are processed, the step three list is rebuilt so it shows the
                ' newly chaptered videos.
                populateOptimiseListView()
                Me.Cursor = Cursors.Default
            End If
        Catch ex As Exception
            Log("Encountered an exception in step2ListView_KeyDown" & vbNewLine & ex.ToString)
        End Try
    End Sub

    Private Sub step3ListView_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles step3ListView.MouseMove
        Dim lviAtMouse As ListViewHitTestInfo = step3ListView.HitTest(e.Location)
        If Not IsNothing(lviAtMouse.Item) Then
            Dim optimiseItem As TunerOptimiseItem = DirectCast(lviAtMouse.Item.Tag, TunerOptimiseItem)
            ' The column after the optimise queue column is treated as the error column, so only X
            ' strictly between the two boundaries counts. For example, with widths 200 and 60, X
            ' from 201 to 259 gives idx 1.
            Dim idx As Integer = If(e.X > optimiseQueueColumnHeader.Width AndAlso _
                e.X < optimiseQueueColumnHeader.Width + errorColumnHeader.Width, 1, 0)

            ' The hand cursor appears only over the error cell of an item with a transcoding
            ' error, which tells the user that a click will show details.
            If Not IsNothing(optimiseItem) AndAlso idx = 1 AndAlso optimiseItem.Item.IsTranscodeError Then
                step3ListView.Cursor = Cursors.Hand
            Else
                step3ListView.Cursor = Cursors.Default
            End If
        Else
            step3ListView.Cursor = Cursors.Default
        End If
    End Sub

    Private Sub step3ListView_Click(ByVal sender As Object, ByVal e As EventArgs) Handles step3ListView.Click
        UpdateListViewBackColor(step3ListView, 0)
        'Check if its the error column and display the error
        Dim clickLocation As Point = step3ListView.PointToClient(Control.MousePosition)
        Dim lviAtPoint As ListViewHitTestInfo = step3ListView.HitTest(clickLocation)
        If Not IsNothing(lviAtPoint.Item) Then
            Dim optimiseItem As TunerOptimiseItem = DirectCast(lviAtPoint.Item.Tag, TunerOptimiseItem)
            Dim idx As Integer = If(clickLocation.X > optimiseQueueColumnHeader.Width AndAlso _
                clickLocation.X < optimiseQueueColumnHeader.Width + errorColumnHeader.Width, 1, 0)

            If Not IsNothing(optimiseItem) AndAlso idx = 1 AndAlso optimiseItem.Item.IsTranscodeError Then
                Dim tCConfig As ElvaRia.ErrorDialogs.ErrorConfig = ElvaRia.ErrorDialogs.ErrorConfigs.DVRPublisherTranscodingErrorConfig
                ' The dialog shows the item's transcoding error text with the code, title and help
                ' link taken from the publisher transcoding error configuration.
                Dim tCErr = New ElvaRia.ErrorDialogs.ErrorDialogForm(tCConfig.Code, tCConfig.Title, optimiseItem.Item.TranscodeError, 0, tCConfig.KnowledgeBaseURL, "ElvaRia Digital Video Recorder")
                tCErr.ShowDialog()
            End If
        End If
    End Sub

    Private Sub step3ListView_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles step3ListView.DoubleClick
        Try
            ' A double-click is ignored while transcoding runs. Otherwise the selected video
            ' becomes the only item in TranscodingList and optimisation starts on it.
            If IsTranscoding() Then Return
            If step3ListView.SelectedItems.Count < 1 Then Return
            TranscodingList = New List(Of TunerOptimiseItem) From {step3ListView.GetStep3VideoID_Selected()}
            beginOptimisationProcess(TranscodingList)
        Catch ex As System.Exception
            LogException(ex)
        End Try
    End Sub

    Private Sub step3ListView_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles step3ListView.KeyDown
        Try
            If e.KeyCode = Keys.Delete Then
                e.Handled = True

                If step3ListView.SelectedItems.Count > 0 Then
                    Dim videolist As New List(Of ListViewItem)

                    ' Each selected video is confirmed one by one, and the confirmed ones are
                    ' collected first, so SelectedItems is not changed while it is being
                    ' enumerated.
                    For Each Item As ListViewItem In step3ListView.SelectedItems

                        Dim message As String = "Are you sure that you want to remove this video?" & vbNewLine & _
                               vbNewLine & Item.Text

                        If MsgBox(message, MsgBoxStyle.YesNo + MsgBoxStyle.Question, "ElvaRia Digital Video Recorder") = MsgBoxResult.Yes Then
                            videolist.Add(Item)
                        End If

                    Next Item

                    Me.Cursor = Cursors.WaitCursor

                    For Each item As ListViewItem In videolist
                        ' The second argument is True only for the last confirmed item, so
                        ' RemoveStep3Item can tell the final removal apart from the others.
                        RemoveStep3Item(item, item Is videolist(videolist.Count - 1))
                    Next

                    Me.Cursor = Cursors.Default

                End If
            End If
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Moves the working copy back to the original path when the two differ. Either way, once the
    ''' working file exists, the optimise controls are reset.
    ''' </summary>
    Private Sub RemoveDVRPrefix(workingFilepath As String, originalFilepath As String)
        If IO.File.Exists(workingFilepath) Then
            If originalFilepath <> workingFilepath Then
                Try
                    ' Setting only Archive clears attributes such as ReadOnly before the move. A
                    ' failed move, for example when the target already exists, is ignored and the
                    ' working file stays in place.
                    IO.File.SetAttributes(workingFilepath, FileAttributes.Archive)
                    IO.File.Move(workingFilepath, originalFilepath)
                Catch ex2 As Exception

                End Try
            End If

            'If this function is executed, the transcoding is complete
            optimisationStatusLabel.Text = ""
            CV247Utility.Instance().UpdateComponentEnable(startOptimiseButton, True)

            SetListViewContextMenu(step3ListView, optimiseContextMenu, False)
        End If
    End Sub

    Private Sub VideoSettingsLinkLabel_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles VideoSettingsLinkLabel.MouseDown
        ' A right-click opens the same menu at the same offset as a left click on the link.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            If Not IsNothing(VideoSettingsContextMenu) Then
                VideoSettingsContextMenu.Show(VideoSettingsLinkLabel, New Point(1, 20))
            End If
        End If
    End Sub


#End Region

    ''' <summary>
    ''' Deletes ElvaRiaDVRLog.txt from the capture folder. Any error, such as the file being in
    ''' use, is ignored.
    ''' </summary>
    Public Sub RemoveLogFile()
        Try
            ' The path is built from GetDVRCaptureFolder on each call, so the log file is looked
            ' up in whatever capture folder is current.
            Dim compressFileInfo As New FileInfo(IO.Path.Combine(GetDVRCaptureFolder(), "ElvaRiaDVRLog.txt"))
            If compressFileInfo.Exists Then
                compressFileInfo.Delete()
            End If

        Catch ex As Exception

        End Try
    End Sub

End Class
