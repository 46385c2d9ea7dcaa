' Hosts the DVR form's closing logic, its local and server free-space labels, the step 2 list of
' recordings (edit, add, delete, preview, save) and the step 3 import queue (start, cancel,
' remove). FormClosing uses the _isClosingDVR flag as a guard and runs its checks in a fixed
' order: display in progress, manual recording, transcoding, then StopConverter. Any of these can
' cancel the close, and each one that does clears the flag again. Step 3 handlers share
' TranscodingList and converter with IsTranscoding, and step 2 deletion restarts
' lowHDSpaceDetectTimer when GetHDSpaceStatus is nonzero.
Imports System.Threading
Imports OBLETRA.Utility.CV247Utility
Imports ElvaRia.DVDRIP.ConfigSettings
Imports ElvaRia.DVDRIP.Base
Imports System.Windows.Forms
Imports System.Linq
Imports System.Security.AccessControl
Imports CaptureAndConvert
Imports CaptureAndConvert.TunerCaptureBase.CaptureStageEnum
Imports CaptureAndConvert.CaptureMachine
Imports OBLETRA.Utility
Imports ElvaRia.DVDRIP.StringLookups
Imports OBLETRA.FileLinks
Imports System.Collections.Generic
Imports ElvaRia.Base
Imports OBLETRA
Imports ElvaRia.Components.MediaEditor
Imports OBLETRA.Utility.BackgroundDialog
Imports System.IO
Imports ElvaRia.Components.MediaEditor.VideoConversion
Imports CaptureAndConvert.Utilities
Imports OnTheFly.Data.ConvertSessions
Imports OBLETRA.Utility.TunerOptimiseItem
Imports System.Security.Permissions
Imports ElvaRia.Components.DVRUtility

Partial Public Class CDVRMultipleCaptureDevices
    Inherits System.Windows.Forms.Form


    'step 1 functions
    Private Function GetNumberOfEnabledTuners() As Integer
        ' Counts the entries in allDevices whose value is True. For example True, False, True
        ' gives 2, and a Nothing dictionary gives 0.
        Dim numTuners As Integer = 0
        If Not IsNothing(allDevices) Then
            For Each kvp As KeyValuePair(Of OBLETRA.XmlDVRTunerAction, Boolean) In allDevices
                numTuners += If(kvp.Value, 1, 0)
            Next
        End If
        Return numTuners
    End Function


    'step 2 functions
    '/////////////////////////////////////////////////////////////////////////
    Private Sub CDVRMultipleCaptureDevices_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        LnLog("Closing DVR form...")

        ' Re-entrancy guard: while a close is already being processed, any further close request
        ' is cancelled at once. Every veto below sets the flag back to False so a later close
        ' attempt is checked from scratch.
        If _isClosingDVR Then
            e.Cancel = True
            Exit Sub
            'Ignore further attempting to close the form if this form is already closing.
        End If

        ' Set before any check runs. Only the path that reaches the end of this handler leaves it
        ' True.
        _isClosingDVR = True

        ' Runs before the tuner checks, so cvbls is already closed and cleared even when a later
        ' check cancels the close.
        If Not IsNothing(cvbls) Then
            cvbls.Close()
            cvbls = Nothing
        End If

        ' Stops at the first tuner found rendering an SBE graph. That tuner is named in the
        ' message and the close is vetoed.
        For Each dvrControl As CDVRRecordControl In deviceControls
            If dvrControl.IsTunerRenderingSBEGraph Then
                MsgBox(String.Format("The ElvaRia Digital Video Recorder has detected that {0} (tuner {1}) is currently displaying a video.", ActionQueue.Instance(dvrControl.TunerFriendlyID).GetTunerDisplayName(), dvrControl.TunerFriendlyID.ToString()) & vbNewLine & vbNewLine & "Please try closing the ElvaRia Digital Video Recorder in a few moments.", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
                e.Cancel = True
                _isClosingDVR = False
                Exit Sub
            End If
        Next

        ' A second pass gathers every manually capturing tuner rather than stopping at the first.
        ' Each entry is "- name (tuner N)" followed by two newlines, so tuners 1 and 3 capturing
        ' give two bullet lines, and any non-empty text vetoes the close.
        Dim currentCapturingTuners As String = String.Empty
        For Each dvrControl As CDVRRecordControl In deviceControls
            If dvrControl.IsTunerManualCapturing Then
                currentCapturingTuners &= String.Format("- {0} (tuner {1})", ActionQueue.Instance(dvrControl.TunerFriendlyID).GetTunerDisplayName(), dvrControl.TunerFriendlyID.ToString()) & vbNewLine & vbNewLine
            End If
        Next
        If Not currentCapturingTuners.Equals(String.Empty) Then
            MsgBox("The ElvaRia Digital Video Recorder has detected that following tuners are currently recording." & vbNewLine & vbNewLine & "Please stop recording before closing the ElvaRia Digital Video Recorder." & vbNewLine & vbNewLine & currentCapturingTuners, MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
            e.Cancel = True
            _isClosingDVR = False
            Exit Sub
        End If

        ' An exception from IsTranscoding or the dialog is swallowed, and closing then continues
        ' as if nothing were being transcoded.
        Try
            If IsTranscoding() Then
                If MsgBox("Closing the ElvaRia Digital Video Recorder will cancel the current video importation process." & vbNewLine & vbNewLine & "Are you sure that you wish to close the ElvaRia Digital Video Recorder?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "ElvaRia Digital Video Recorder") = MsgBoxResult.No Then
                    e.Cancel = True
                    _isClosingDVR = False
                    Exit Sub
                End If
            End If
        Catch ex As Exception
        End Try

        ' The timer is stopped and released before StopConverter is asked. If the close is
        ' deferred below, the timer stays Nothing because nothing in this handler recreates it.
        If Not IsNothing(lowHDSpaceDetectTimer) Then
            lowHDSpaceDetectTimer.Enabled = False
            lowHDSpaceDetectTimer.Dispose()
            lowHDSpaceDetectTimer = Nothing
            Log("lowHDSpaceDetectTimer is disposed.")
        End If

        ' A True result cancels this close, clears the guard and sets ExitDVR.
        If StopConverter() Then
            e.Cancel = True
            _isClosingDVR = False
            ExitDVR = True
            Log("converter is not null, return..")
            Exit Sub
        End If

        ResetCVSystemTrayTooltip()

        ' Detaches this form's handlers from every record control and from each tuner's
        ' ActionQueue, after each control's timers are disposed, so they no longer call back into
        ' the closing form.
        If Not IsNothing(deviceControls) AndAlso deviceControls.Count > 0 Then
            For Each dvrControl As CDVRRecordControl In deviceControls
                dvrControl.DisposeTimers()
                RemoveHandler ActionQueue.Instance(dvrControl.TunerFriendlyID).AddedCaptureItem, AddressOf OnAddStep2Item
                RemoveHandler dvrControl.OnTooltipContentUpdate, AddressOf UpdateTooltipContent
                RemoveHandler dvrControl.EventUpdateLocalSpace, AddressOf OnUpdateLocalSpace
                RemoveHandler dvrControl.DVBTChannelScanRequest, AddressOf OnEventDVBTChannelScanRequest
                RemoveHandler dvrControl.OnTunerActionQueueStarted, AddressOf OnTunerActionQueueStarted
                RemoveHandler ActionQueue.Instance(dvrControl.TunerFriendlyID).AddedCaptureItem, AddressOf OnAddStep2Item
            Next
        End If

    End Sub

    ''' <summary>
    ''' Does nothing unless a saved status string exists. It restores that text to the tray icon and
    ''' clears it, so a second call is a no-op. Hiding and then showing the NotifyIcon re-adds it to
    ''' the notification area with the restored text.
    ''' </summary>
    Private Sub ResetCVSystemTrayTooltip()
        If Not IsNothing(lastCVStatusStr) Then
            [base].CVTrayIcon.Text = lastCVStatusStr
            lastCVStatusStr = Nothing
            [base].CVTrayIcon.Visible = False
            [base].CVTrayIcon.Visible = True
        End If
    End Sub


    ''' <summary>
    ''' SetFunctionWhenLowHDSpace runs only when DisplayLowSpaceWarningMessage returns True.
    ''' Exceptions are logged and not rethrown, so they never escape the tick handler.
    ''' </summary>
    Private Sub lowHDSpaceDetectTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lowHDSpaceDetectTimer.Tick
        Try
            If DisplayLowSpaceWarningMessage() = True Then
                SetFunctionWhenLowHDSpace()
            End If
        Catch ex As Exception
            Log("Occured an exception in low HD space detection thread." & vbNewLine & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Renames each top-level .wtv file in the tuner's capture directory that starts with "DVR_"
    ''' and passes the extension check, dropping the prefix in the same folder. For example
    ''' DVR_news.wtv becomes news.wtv. A failure on one file, such as a target that already exists,
    ''' is logged and the loop moves on.
    ''' </summary>
    Private Sub CheckAndRemoveDVR_Prefix(ByVal tunerFriendlyID As Byte)
        For Each templateFile As System.IO.FileInfo In CaptureAndConvert.Utilities.DirectShowUtils.Instance().GetTunerCaptureDiretory(tunerFriendlyID).GetFiles("*.wtv", IO.SearchOption.TopDirectoryOnly)
            Try
                If templateFile.Name.StartsWith("DVR_") AndAlso PlaybackInfo.IsValidCVDVRRecordingVideo(templateFile.Extension.ToLower()) Then
                    templateFile.MoveTo(IO.Path.Combine(templateFile.DirectoryName, templateFile.Name.Substring("DVR_".Length)))
                End If
            Catch ex As Exception
                LogException(ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Queues as "External" each file in the top level of the DVR capture folder that has no "DVR_"
    ''' prefix, has a valid recording extension, and is not locally referenced by a ".edit" or
    ''' ".add" entry. Errors on a single file are swallowed so the scan continues.
    ''' </summary>
    Public Sub createEditFilesForExternalVideos()

        For Each file As String In IO.Directory.GetFiles(GetDVRCaptureFolder())
            Try
                Dim fileInfo As New IO.FileInfo(file)
                Dim lowerCaseExtension = fileInfo.Extension.ToLower()

                If Not fileInfo.Name.StartsWith("DVR_") AndAlso PlaybackInfo.IsValidCVDVRRecordingVideo(lowerCaseExtension) AndAlso
                            Not IsLocallyReferenced(fileInfo.Name, ".edit") AndAlso
                            Not IsLocallyReferenced(fileInfo.Name, ".add") Then

                    addVideoFileToEditQueue("External", fileInfo.FullName, fileInfo.Name, True, True, DateTime.MinValue, True)

                End If
            Catch ex As Exception
            End Try
        Next

    End Sub

    Public Sub UpdateLocalSpace()
        ' Free space is read for the DVRMultiStep source and passed to the overload below.
        UpdateLocalSpace(CV247Utility.Instance().GetDVRHardDriveFreeSpaceInByte(CaptureAndConvert.ApplicationSource.DVRMultiStep))
    End Sub

    Public Sub UpdateLocalSpace(ByVal hdSpaceInBytes As ULong)
        Try
            ' If formatting or updating fails, the label falls back to showing the capture folder
            ' path instead of a size.
            CV247Utility.Instance().UpdateComponentText(localDiskSpaceLabel, CV247Utility.Instance().GetFormattedHDSpace(hdSpaceInBytes) & " Available Locally for Recording")
        Catch ex As Exception
            CV247Utility.Instance().UpdateComponentText(localDiskSpaceLabel, "Source: " & GetDVRCaptureFolder())
        End Try
    End Sub

    Private Sub OnUpdateLocalSpace(ByVal sender As Object, ByVal e As EventArgs)
        UpdateLocalSpace()
    End Sub
    Private Sub UpdateServerSpace()
        Try
            ' On failure the server label is blanked and the exception is logged.
            CV247Utility.Instance().UpdateComponentText(serverDiskSpaceLabel, CV247Utility.Instance().GetFormattedHDSpace(GetDiskSpaceOnServer()) & " Available on ElvaRia Publisher")
        Catch ex As Exception
            CV247Utility.Instance().UpdateComponentText(serverDiskSpaceLabel, "")
            LogException(ex)
        End Try
    End Sub

#Region "Edit Item"
    Private Sub startEditItem(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditRecordingToolStripMenuItem.Click
        ' Only the first selected row is edited, even when several rows are selected.
        If Me.step2ListView.SelectedItems.Count > 0 Then

            Me.Cursor = Cursors.WaitCursor

            beginEditItemProcess(Me.step2ListView.SelectedItems(0))

            Me.Cursor = Cursors.Default
        End If
    End Sub

    Private Sub addExistingRecording(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddAnExistingDigitalRecordingToolStripMenuItem.Click
        Dim ofd As New OpenFileDialog
        ' Only files whose raw extension passes IsValidCVVideo are queued. Unlike
        ' createEditFilesForExternalVideos, this passes False for the second and third flags.
        ofd.Filter = GetOpenVideoFileDialogFilterTextInFixGroup()
        ofd.FilterIndex = 6
        ofd.Title = "Please select the digital video files to be added"
        ofd.Multiselect = True

        If ofd.ShowDialog = DialogResult.OK Then
            Try
                For Each filename As String In ofd.FileNames
                    Dim fInfo As New IO.FileInfo(filename)
                    If PlaybackInfo.IsValidCVVideo(fInfo.Extension) Then
                        addVideoFileToEditQueue("External", fInfo.FullName, fInfo.Name, False, False, DateTime.MinValue, True)
                    End If
                Next
            Catch ex As Exception
                LogException(ex)
            End Try

            UpdateLocalSpace()
        End If
    End Sub

    Private Sub removeEditItem(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteToolStripMenuItem.Click
        If Me.step2ListView.SelectedItems.Count > 0 Then
            Dim videoIDsToRemove As New List(Of TunerScheduleItem)
            ' Asks for confirmation once per selected row and collects only the rows answered Yes.
            ' Nothing is deleted until every row has been asked about.
            For Each Item As ListViewItem In Me.step2ListView.SelectedItems

                If MsgBox("Are you sure that you want to delete this recording?" & vbNewLine & vbNewLine & Item.Text & vbNewLine & vbNewLine & "Warning: You will no longer be able to edit or export this recording.", MsgBoxStyle.Critical Or MsgBoxStyle.YesNo, "ElvaRia Digital Video Recorder") = MsgBoxResult.Yes Then
                    videoIDsToRemove.Add(CType(Item.Tag, TunerScheduleItem))
                End If

            Next
            If videoIDsToRemove.Count > 0 Then
                Me.Cursor = Cursors.WaitCursor

                For Each vItem As TunerScheduleItem In videoIDsToRemove
                    Try
                        Dim isDeleteRecordedVideoFile As Boolean = True
                        ' The recorded file stays on disk when an SBE profile still refers to it.
                        ' The list item is removed either way.
                        If IsCapturedWTVFileReferredBySBEProfile(vItem) Then
                            isDeleteRecordedVideoFile = False
                        End If

                        RemoveStep2Item(vItem, True, isDeleteRecordedVideoFile)
                    Catch ex As Exception
                        LogException(ex)
                    End Try
                Next

                ' After deletion, free space is re-read and the low-space handling is
                ' re-evaluated. The detection timer restarts only when GetHDSpaceStatus is nonzero
                ' and the timer still exists.
                UpdateLocalSpace()

                SetFunctionWhenLowHDSpace()
                If GetHDSpaceStatus() <> 0 AndAlso Not IsNothing(lowHDSpaceDetectTimer) Then
                    lowHDSpaceDetectTimer.Start()
                End If
                Me.Cursor = Cursors.Default
            End If

        End If
    End Sub

    Private Sub UpdateListViewBackColor(ByVal lv As ListView, ByVal startIndex As Integer)

        ' Re-invokes itself on the list view's UI thread when called from another thread.
        If lv.InvokeRequired Then
            lv.Invoke(New Action(Of ListView, Integer)(AddressOf UpdateListViewBackColor), lv, startIndex)
            Exit Sub
        End If

        ' An out-of-range start recolours the whole list. For example a start of 5 with 3 items
        ' becomes 0.
        If startIndex < 0 OrElse startIndex >= lv.Items.Count Then
            startIndex = 0
        End If
        ' Colour depends only on the row index, so after rows shift only rows from startIndex
        ' onward need recolouring.
        For index = startIndex To lv.Items.Count - 1
            lv.Items(index).BackColor = GetDVRListAlternativeBackColor(index)
        Next
    End Sub

    Private Sub previewRecording(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PreviewRecordingToolStripMenuItem.Click
        If step2ListView.SelectedItems.Count > 0 Then
            Dim vItem As TunerScheduleItem = DirectCast(Me.step2ListView.SelectedItems(0).Tag, TunerScheduleItem)
            If vItem IsNot Nothing Then
                Try
                    ' Launches mplayer2 with the full path built from the tuner's capture
                    ' directory and OutputFile, wrapped in double quotes so paths with spaces stay
                    ' one argument. A launch failure is shown using the form's title.
                    Process.Start("mplayer2", Chr(34) & IO.Path.Combine(CaptureAndConvert.Utilities.DirectShowUtils.Instance().GetTunerCaptureDiretory(vItem.tunerFriendlyID).FullName, vItem.m_tuner.OutputFile) & Chr(34))
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, Text)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each step is wrapped on its own so a failure in one still lets the remaining steps run.
    ''' </summary>
    Private Sub refreshEditList(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RefreshToolStripMenuItem.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            createEditFilesForExternalVideos()
        Catch ex As Exception

        End Try
        Try
            populateStep2ListView()
        Catch ex As Exception
        End Try
        Try
            UpdateLocalSpace()
        Catch ex As Exception
        End Try
        Me.Cursor = Cursors.Default
    End Sub

#End Region

#Region "save videos"
    Private Sub saveRecordingAs(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveVideoAsToolStripMenuItem.Click
        If Me.step2ListView.SelectedItems.Count > 0 Then
            Dim vItem As TunerScheduleItem = DirectCast(Me.step2ListView.SelectedItems(0).Tag, TunerScheduleItem)
            If vItem IsNot Nothing Then
                Try
                    Dim sourceVideo As New IO.FileInfo(IO.Path.Combine(CaptureAndConvert.Utilities.DirectShowUtils.Instance().GetTunerCaptureDiretory(vItem.tunerFriendlyID).FullName, vItem.m_tuner.OutputFile))
                    ' Drops the leading dot, so ".wtv" becomes "wtv" and the filter reads "WTV
                    ' Files (*.wtv)|*.wtv". A file with no extension makes Substring throw, and
                    ' the outer catch only logs it.
                    Dim ext As String = sourceVideo.Extension.Substring(1)
                    Dim sfd As New SaveFileDialog
                    sfd.Filter = ext.ToUpper & " Files (*." & ext.ToLower & ")|*." & ext.ToLower
                    sfd.RestoreDirectory = True

                    If sfd.ShowDialog = Windows.Forms.DialogResult.OK Then
                        Try

                            ' Clears attributes on an existing target, such as read-only, so the
                            ' overwriting copy can replace it.
                            If IO.File.Exists(sfd.FileName) Then
                                IO.File.SetAttributes(sfd.FileName, FileAttributes.Normal)
                            End If
                            sourceVideo.CopyTo(sfd.FileName, True)
                        Catch ex As Exception
                            MsgBox("An error has occurred whilst trying to save this video file to the specified location." & vbNewLine & vbNewLine & "Please ensure that it is currently not in use.", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
                        End Try
                    End If
                Catch ex As Exception
                    LogException(ex)
                End Try
            End If
        End If
    End Sub

#End Region

    '/////////////////////////////////////////////////////////////////////////


    '/////////////////////////////////////////////////////////////////////////
    'step 3 functions
    Private Sub CancelVideoImportation(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Cancelling is refused when IsTranscoding reports nothing in progress.
        If Not IsTranscoding() Then
            MsgBox("The ElvaRia Digital Video Recorder could not detect videos that are currently being imported to ElvaRia", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
            Exit Sub
        End If
        If step3ListView.SelectedItems.Count > 0 Then

            ' Collects input paths to compare against the converter's current input. Capacity is
            ' the number of selected rows.
            Dim idsToAbort As New List(Of String)(step3ListView.SelectedItems.Count)
            Dim oiToAbort As TunerOptimiseItem

            For Each item As ListViewItem In Me.step3ListView.SelectedItems
                ' Items are matched by Equals with the list item's Tag. A row with no match
                ' is skipped silently.
                oiToAbort = TranscodingList.ToList().Find(
                    Function(oi)
                        Return oi.Equals(item.Tag)
                    End Function
                )
                If Not IsNothing(oiToAbort) Then
                    ' A matched item is flagged Aborted and its status row updated, even when it
                    ' is not the one the converter is running.
                    oiToAbort.Aborted = True
                    UpdateOptimiseItemStatus(oiToAbort, "", True)
                    ' External files are identified by their Filename as stored. Tuner recordings
                    ' use the capture directory joined with "DVR_" plus the filename, matching the
                    ' prefixed name on disk.
                    If oiToAbort.Item.IsExternalFile() Then
                        idsToAbort.Add(oiToAbort.Item.Filename)
                    Else
                        idsToAbort.Add(Path.Combine(CaptureAndConvert.Utilities.DirectShowUtils.Instance().GetTunerCaptureDiretory(oiToAbort.TunerFriendlyID).FullName, "DVR_" & oiToAbort.Item.Filename))
                    End If
                End If
            Next
            CV247Utility.Instance().UpdateListViewUnselectAll(step3ListView)

            ' Only the running conversion is stopped, and only when its InputFile exactly equals
            ' one of the built paths. Other aborted items are left flagged only.
            If Not IsNothing(converter) AndAlso idsToAbort.Contains(converter.InputFile) Then
                converter.Stop()
            End If
        Else
            MsgBox("Please select a recording from the left to cancel the video importation from ElvaRia.", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
        End If
    End Sub

    Private Sub startOptimiseItem(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Starting requires that nothing is transcoding, that the step 3 list is not empty, and
        ' that at least one row is selected, checked in that order.
        If IsTranscoding() Then
            MsgBox("Please wait until the current video compression process is complete before attempting to add another video to ElvaRia Publisher.", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
            Exit Sub
        End If
        If step3ListView.IsEmpty Then
            MsgBox("There are currently no edited recordings to add to ElvaRia Publisher.", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
            Exit Sub
        End If
        If Me.step3ListView.SelectedItems.Count = 0 Then
            MsgBox("Please select a recording from the left to add to ElvaRia Publisher.", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
            Exit Sub
        End If
        ' Replaces TranscodingList with a new list of the selected items, which
        ' beginOptimisationProcess then works through.
        TranscodingList = New List(Of TunerOptimiseItem)(step3ListView.GetStep3VideoIDList_Selected()) 'list all selected item to transcoding list

        beginOptimisationProcess(TranscodingList)

    End Sub

    Private Sub removeOptimiseItem(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Removal is blocked while transcoding, and also on an empty list.
        If IsTranscoding() Then
            MsgBox("Please wait until the current video compression process is complete before attempting to remove a video", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
            Exit Sub
        End If

        If step3ListView.IsEmpty Then
            MsgBox("There are currently no edited recordings to remove from the queue.", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
            Exit Sub
        End If

        If Me.step3ListView.SelectedItems.Count > 0 Then
            Dim Step3ItemsToRemove As New List(Of ListViewItem)
            For Each Item As ListViewItem In Me.step3ListView.SelectedItems
                If MsgBox("Are you sure that you want to remove this video?" & vbNewLine & vbNewLine & Item.Text, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "ElvaRia Digital Video Recorder") = MsgBoxResult.Yes Then
                    Step3ItemsToRemove.Add(Item)
                End If
            Next

            Me.Cursor = Cursors.WaitCursor
            For Each Item As ListViewItem In Step3ItemsToRemove
                Try
                    ' The second argument is True only for the last confirmed row, compared by
                    ' reference. For example three confirmed rows pass False, False, True.
                    RemoveStep3Item(Item, Item Is Step3ItemsToRemove(Step3ItemsToRemove.Count - 1))
                Catch ex As Exception
                    LogException(ex)
                End Try
            Next

            Me.Cursor = Cursors.Default
        Else
            ' Reached only when nothing is selected. Rows declined at the prompt above simply
            ' produce no removal.
            MsgBox("Please select a recording from the left to remove from the queue.", MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
        End If
    End Sub
End Class
