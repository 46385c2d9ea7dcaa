' Handles the editor form's menu commands, player panel events, playback speed box, progress
' trackbar and subtitle grid edit events, mostly by passing the work to form routines, to ctrlFile
' for subtitle data and to cntPlayer for playback. The Save and Save-and-Exit commands commit data
' in a fixed order: first a pending new item, then pending edits to the current item, then the
' file itself. The mutex mutMainProcess is taken by the trackbar scroll, save-created-item and
' grid begin/end edit handlers, so their work runs one at a time. The blSuspendUiUpdate and
' blSuspendDataGridUpdate flags are raised around steps that change player or grid state. Many
' handlers rethrow ThreadAbortException and log other errors through CvLog.RecordMessage with a
' GUID tag, while the player panel handlers write errors to the console.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports ElvaRia.CaptionTools.TimedTextControls
Imports ElvaRiaPackageUtil
Imports DorvoVel.PlayerControl

Partial Friend Class ElvaRiaSubtitleEditForm
    Inherits System.Windows.Forms.Form

#Region "Member variables and enumerators"

#End Region

    ''' <summary>
    ''' Replaces the loaded subtitle items with the contents of ctrlFile.AutoSavedFilePath, asking
    ''' first whether unsaved changes should be saved.
    ''' </summary>
    Private Sub miFileRecoverAutoSaveData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miFileRecoverAutoSaveData.Click
        Dim blCancel As Boolean = False
        Dim rsltUsrChoice As DialogResult = DialogResult.None

        Try
            ' When the auto-saved file is gone, nothing is loaded and the menu item is hidden
            ' instead.
            If File.Exists(ctrlFile.AutoSavedFilePath) Then
                ' Check if there is any change.
                If ctrlFile.SubtitleDataChanged Then
                    ' Button3 makes Cancel the default, so pressing Enter by accident does not
                    ' discard or overwrite anything.
                    rsltUsrChoice = MessageBox.Show(My.Application.Info.Title & " detects subtitles for this video have been changed." & ControlChars.NewLine & ControlChars.NewLine & _
                                                    "Do you want to save these changes?", _
                                                    My.Application.Info.Title, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)
                    If rsltUsrChoice = DialogResult.Yes Then
                        SaveCurrentSubtitleData(blCancel)
                    ElseIf rsltUsrChoice <> DialogResult.No Then
                        blCancel = True
                    End If
                End If

                ' Returning here leaves the currently loaded items exactly as they were.
                If blCancel Then Exit Sub

                ' Replace current subtitle data.
                ctrlFile.ClearSubtitleData()
                ' Clearing first makes the auto-saved file replace the current items instead of
                ' being added after them, which is what the Import command does with the same
                ' call.
                ctrlFile.AppendSubtitleData(ctrlFile.AutoSavedFilePath)

                ' Refresh UI.
                UpdateCurrentSelection()
                ' Selection and video details are refreshed only after the data swap, so they
                ' reflect the recovered items.
                UpdateVideoDetails()
            Else
                ' Hiding the item stops the user from being offered a recovery that has nothing to
                ' load.
                miFileRecoverAutoSaveData.Visible = False
            End If
        Catch tex As Threading.ThreadAbortException
            ' ThreadAbortException gets its own catch so the general handler below never logs it
            ' as an error; it is passed straight on.
            Throw tex
        Catch ex As Exception
            ' The GUID string tags this logging site.
            CvLog.RecordMessage(ex, _
                                "Error occurred while recovering auto saved file.", _
                                "{C58E65CF-FF6A-412e-BEC2-CCFAA8A91A71}")
        End Try
    End Sub

    ''' <summary>
    ''' Commits a pending new item, then pending edits to the current item, then writes the file, so
    ''' the saved file contains both.
    ''' </summary>
    Private Sub miFileSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miFileSave.Click
        Dim blCancel As Boolean = False
        Dim dlgSelectFileLocation As SaveFileDialog = Nothing

        Try
            ' Before save the data, check if there is any created item 
            ' has not been saved.
            SaveCurrentNewSubtitleItem()

            ' Check if there is any unsaved changes on item.
            SaveCurrentSubtitleItemContentChange()

            ' Save changes to original file.
            SaveCurrentSubtitleData(blCancel)

        Catch tex As Threading.ThreadAbortException
            Throw tex
        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while saving subtitle file.", _
                                "{6E5ABC02-07BD-4ff2-A3A8-9097F758BC2D}")
        Finally
            If dlgSelectFileLocation IsNot Nothing Then dlgSelectFileLocation.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The empty path and the True flag go to SaveCurrentSubtitleDataAs unchanged; this handler
    ''' only adds error logging around it.
    ''' </summary>
    Private Sub miFileSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miFileSaveAs.Click
        Dim dgfFilePath As String = String.Empty

        Try
            ' Save data as new file.
            SaveCurrentSubtitleDataAs(dgfFilePath, True)
        Catch tex As Threading.ThreadAbortException
            Throw tex
        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while save subtitle file to another name.", _
                                "{295C0D53-B626-406b-8974-54B270BD87E3}")
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick a subtitle file and appends its items to the current data without
    ''' clearing what is already loaded.
    ''' </summary>
    Private Sub miFileImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miFileImport.Click
        Dim dlgOpenFile As OpenFileDialog = Nothing
        Dim intCntTblSbtIemRec As Integer

        Try

            ' Create dialog box to prompt user asking a file to be opened.
            dlgOpenFile = New OpenFileDialog

            ' Specify the file dialog filter to *.srt.
            dlgOpenFile.Filter = FILE_DIALOG_FILTER_SUBTITLE_FILE

            ' Cancelling the dialog imports nothing.
            If dlgOpenFile.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                ' Get current record.
                intCntTblSbtIemRec = dsSubtitle.CvSubtitleItem.Rows.Count

                ' Turn on flag for suspend data grid data checking.
                blSuspendDataGridUpdate = True
                ' The inner Try/Finally clears blSuspendDataGridUpdate even when the append
                ' throws; the exception still reaches the outer catch and is logged.
                Try
                    ' Start import process.
                    ctrlFile.AppendSubtitleData(dlgOpenFile.FileName)
                Finally
                    blSuspendDataGridUpdate = False
                End Try
            End If

        Catch tex As Threading.ThreadAbortException
            Throw tex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while importing subtitle data.", "{F7C729F6-3338-4f50-BE63-C12A7CEFE7F2}")
        Finally
            ' The dialog is disposed on every path, including errors.
            If dlgOpenFile IsNot Nothing Then dlgOpenFile.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the subtitle data to the record's library location, but only for library records that
    ''' have no conflicting items and an existing source subtitle path.
    ''' </summary>
    Private Sub miFileExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miFileExport.Click
        Dim rsltUsrChoice As DialogResult = DialogResult.None
        Dim intNumOfConflicts As Integer = 0
        Dim strSbtDBkFltPth As String = String.Empty
        Dim dlgBackupFileDest As SaveFileDialog = Nothing

        Try
            ' Videos not from the library have no target path, so the Else branch only shows an
            ' error.
            If ctrlFile.RecordFromLibrary Then
                ' Check if there is any conflict data on any item within the subtitle data.
                UpdateConflictStatus()
                intNumOfConflicts = GetNumberOfConflicts()
                ' A negative count is treated as a failed analysis, zero lets the export continue,
                ' and any positive count blocks it until resolved.
                If intNumOfConflicts < 0 Then
                    MessageBox.Show("ElvaRia Subtitle Editor encountered an error while analyzing current data conflict." & ControlChars.NewLine & ControlChars.NewLine & _
                                    "Data cann't be exported to library at the moment.", _
                                    My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                ElseIf intNumOfConflicts <> 0 Then
                    MessageBox.Show(My.Application.Info.Title & " detects there is data conflict in the subtitle data." & ControlChars.NewLine & ControlChars.NewLine & _
                                    "The program cannot export the subtitle data to library at the moment." & ControlChars.NewLine & ControlChars.NewLine & _
                                    "Please resolve the conflict and try again.", _
                                    My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If

                ' Check if any subtitle document has been created.
                If ctrlFile.SourceSubtitleFilePath.Length Then
                    ' The True argument makes the comparison ignore case, so two paths differing
                    ' only in letter case count as the same file and the data is saved in place.
                    If String.Compare(ctrlFile.SourceSubtitleFilePath, ctrlFile.RecordSubtitleDataLibraryPath, True) = 0 Then
                        ' It's likely subtitle data open is from library and it is approved, 
                        ' no more action need to take.
                        ctrlFile.SaveCurrentSubtitleData()
                    Else
                        ' Check if there is existing subtitle data file on library.
                        If File.Exists(ctrlFile.RecordSubtitleDataLibraryPath) Then
                            rsltUsrChoice = MessageBox.Show(My.Application.Info.Title & " detects there is existing subtitle file for this record in the library." & ControlChars.NewLine & ControlChars.NewLine & _
                                                            "Do you want to backup the current subtitle file?", _
                                                            My.Application.Info.Title, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                            ' Yes asks for a backup location first, No skips the backup and
                            ' exports over the existing library file, and Cancel stops the export.
                            If rsltUsrChoice = Windows.Forms.DialogResult.Yes Then
                                ' Create backup process.
                                dlgBackupFileDest = New SaveFileDialog
                                dlgBackupFileDest.Filter = FILE_DIALOG_FILTER_SUBTITLE_FILE
                                dlgBackupFileDest.Title = "Please choose the backup location and filename"
                                rsltUsrChoice = dlgBackupFileDest.ShowDialog(Me)

                                ' Cancelling the backup dialog aborts the whole export, so the
                                ' library file is never overwritten without the backup the user
                                ' asked for.
                                If rsltUsrChoice = Windows.Forms.DialogResult.OK Then
                                    ' Action begin now.
                                    ctrlFile.BackupCurrentRecordLibrarySubtitleData(dlgBackupFileDest.FileName)
                                Else
                                    ' Reset user choice. Cancel all action.
                                    Exit Sub
                                End If
                            ElseIf rsltUsrChoice = Windows.Forms.DialogResult.Cancel Then
                                Exit Sub
                            End If
                        End If


                        ' Start export process.
                        ctrlFile.ExportCurrentSubtitleDataToLibrary()

                        ' Only the export branch confirms; the in-place save branch above finishes
                        ' without a message.
                        MessageBox.Show("Subtitle data has been exported to the library.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
            Else
                ' Reached when ctrlFile.RecordFromLibrary is False.
                MessageBox.Show(My.Application.Info.Title & " cann't identify the location the subtitle data should be saved to." & ControlChars.NewLine & ControlChars.NewLine & _
                                "This video is not from ElvaRia Library.", _
                                My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Catch tex As Threading.ThreadAbortException
            Throw tex
        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while exporting subtitle data to the library.", _
                                "{D6ACB607-AE5C-4c82-8E7E-E1D3159E2CA9}")
        Finally
            ' The backup dialog exists only when the user chose Yes, hence the Nothing check.
            If dlgBackupFileDest IsNot Nothing Then dlgBackupFileDest.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Opens the preference form; errors are logged, and ThreadAbortException is not singled out
    ''' here.
    ''' </summary>
    Private Sub miFilePreferenceOption_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miFilePreferenceOption.Click
        Try
            DisplayPreferenceOptionForm()
        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while trying to open preference from.", _
                                "{CB90E732-38AB-447e-AFFF-45CE4E6EB917}")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same three-step commit as Save, then closes the form only if blCancel is still
    ''' False afterwards.
    ''' </summary>
    Private Sub miFileSaveAndExitOption_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miFileSaveAndExitOption.Click
        Dim blCancel As Boolean = False

        Try
            SaveCurrentNewSubtitleItem()

            ' Check if there is any unsaved changes on item.
            SaveCurrentSubtitleItemContentChange()

            ' Save data as file.
            SaveCurrentSubtitleData(blCancel)

            ' A cancelled save keeps the form open so the user's data stays on screen.
            If Not blCancel Then Me.Close()

        Catch tex As Threading.ThreadAbortException
            Throw tex
        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while saving subtitle file.", _
                                "{6E5ABC02-07BD-4ff2-A3A8-9097F758BC2D}")
        End Try
    End Sub

    Private Sub miFileExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miFileExit.Click
        Try
            Me.Close()
        Catch tex As Threading.ThreadAbortException
            Throw tex
        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while closing form.", _
                                "{00E6ADE3-02D5-432f-8562-A78A30BA4707}")
        End Try
    End Sub

    Private Sub miEdit_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miEdit.DropDownOpening
    End Sub

    Private Sub miEditSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miEditSelectAll.Click
        dgvSubtitleItem.SelectAll()
    End Sub

    Private Sub miEditClearSelection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miEditClearSelection.Click
        dgvSubtitleItem.ClearSelection()
    End Sub

    ''' <summary>
    ''' Switches the editor to Add mode after stopping any playback of the selected section.
    ''' </summary>
    Private Sub miEditCreateNewSubtitleItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miEditCreateNewSubtitleItem.Click
        Try
            ' The request is skipped when no player is loaded or when blSuspendUiUpdate is already
            ' raised by another step in progress.
            If cntPlayer IsNot Nothing AndAlso _
               Not blSuspendUiUpdate Then
                ' Raising the flag before the mode change keeps a second request from starting
                ' while this one runs.
                blSuspendUiUpdate = True

                ' Check if the player is playing selected section.
                StopPlayingSelectedSection()

                ' Set flag to Add.
                CurrentEditMode = EditMode.Add

                blSuspendUiUpdate = False
            End If
        Catch tex As Threading.ThreadAbortException
            Throw tex
        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while creating new subtitle item.", _
                                "{C4297C2D-FA18-4225-817B-2B354DEDCE0D}")
        End Try
    End Sub

    ''' <summary>
    ''' Commits the newly created item while holding mutMainProcess, so it cannot overlap trackbar
    ''' scrolling or grid begin/end edit handling, which take the same mutex.
    ''' </summary>
    Private Sub miEditSaveCreatedItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miEditSaveCreatedItem.Click
        Try
            ' WaitOne without a timeout blocks until the mutex is free and returns True once it is
            ' owned, so the release in Finally only runs when the mutex was actually taken.
            If mutMainProcess.WaitOne Then
                Try
                    SaveCurrentNewSubtitleItem()
                Catch tex As Threading.ThreadAbortException
                    Throw tex
                Catch ex As Exception
                    CvLog.RecordMessage(ex, _
                                        "Error occurred while saving new created subtitle item", _
                                        "{F42E65B3-14D4-48f9-8D6B-DA111874B13B}")
                Finally
                    ' Released in Finally so a failed save does not leave the other handlers
                    ' blocked.
                    mutMainProcess.ReleaseMutex()
                End Try
            End If
        Catch tex As Threading.ThreadAbortException
            Throw tex
        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while saving new created subtitle item.", _
                                "{8FDDF121-C4B5-4106-BAC7-C42B105B51B0}")
        End Try
    End Sub

    Private Sub miEditRemoveSelectedSubtitleItems_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miEditRemoveSelectedSubtitleItems.Click
        OnRemoveSelectedSubtitleItems()
    End Sub

    Private Sub miOptionAdjustPlaybackSpeed_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miOptionAdjustPlaybackSpeed.Click
        DisplayAdjustPlaybackSpeedRateForm()
    End Sub

    Private Sub miOptionAdjustNavigationSpeed_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miOptionAdjustNavigationSpeed.Click
        DisplayAdjustNavigationSpeedForm()
    End Sub

    ''' <summary>
    ''' Button2 makes No the default answer for this irreversible reset.
    ''' </summary>
    Private Sub miOptionResetAllSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miOptionResetAllSettings.Click
        Try
            ' My.Settings.Reset restores every user setting to its default, and LoadUserSettings
            ' then reapplies those values to the form.
            If MessageBox.Show("This operation will reset all of your customised settings." & ControlChars.NewLine & ControlChars.NewLine & _
                               "Do you want to continue?", _
                               My.Application.Info.Title, _
                               MessageBoxButtons.YesNo, _
                               MessageBoxIcon.Question, _
                               MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then

                ' Reset.
                My.Settings.Reset()
                ' Refresh UI.
                LoadUserSettings()
            End If

        Catch tex As Threading.ThreadAbortException
            Throw tex
        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while handling reset all saved settings.", _
                                "{DF76D253-12F8-4427-8BEB-29AC23992E55}")
        End Try
    End Sub

    ''' <summary>
    ''' Modal forms shown with ShowDialog are not disposed when closed, so the about box is disposed
    ''' in Finally.
    ''' </summary>
    Private Sub miHelpAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miHelpAbout.Click
        Dim frmAboutForm As frmAbout = Nothing

        Try
            ' Init the form.
            frmAboutForm = New frmAbout

            ' Showdialog.
            frmAboutForm.ShowDialog(Me)

        Catch tex As Threading.ThreadAbortException
            Throw tex
        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while showing the about box.", _
                                "{41FD7F57-C4DB-4097-9066-009DF4CF94B7}")
        Finally
            If frmAboutForm IsNot Nothing Then frmAboutForm.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Clicking the panel background ends any start, end or current time editing by switching the
    ''' edit field to EditField.Unknown.
    ''' </summary>
    Private Sub grbPlayerAndData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles grbPlayerAndData.Click
        Try
            SwitchTimeEdit(EditField.Unknown)
        Catch tex As Threading.ThreadAbortException
            Throw tex
        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while clicking the cntPlayer and data panel.", _
                                "{EECF093E-9802-44f2-9767-024E1C1CDE56}")
        End Try
    End Sub

    Private Sub pnlPlayer_Click(sender As System.Object, e As System.EventArgs) Handles pnlPlayer.Click
        Try
            SetPlayerInfoText()
        Catch tex As Threading.ThreadAbortException
            Throw tex
        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while handling cntPlayer panel click event.", _
                                "{FC682D63-E783-42ed-A2C8-9DE52CFD530B}")
        End Try
    End Sub

    ''' <summary>
    ''' Update forces any pending repaint to run now, so the renderer is redrawn at the new panel
    ''' size; the console line is a size trace.
    ''' </summary>
    Private Sub pnlPlayer_SizeChanged(sender As System.Object, e As System.EventArgs) Handles pnlPlayer.SizeChanged
        Try
            ' Repaint the form.
            Me.Update()
            System.Console.WriteLine("pnlPlayer_SizeChanged {0} {1}", pnlPlayer.Width, pnlPlayer.Height)
        Catch ex As Exception
            System.Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Each panel paint asks the player to redraw its renderer, since the video surface is not
    ''' painted by the panel itself.
    ''' </summary>
    Private Sub pnlPlayer_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles pnlPlayer.Paint
        Try
            If cntPlayer IsNot Nothing Then
                cntPlayer.RepaintRenderer()
                System.Console.WriteLine("pnlPlayer_Paint")
            End If
        Catch ex As Exception
            System.Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Moving the panel also triggers a renderer repaint so the video follows the panel's new
    ''' position.
    ''' </summary>
    Private Sub pnlPlayer_LocationChanged(sender As System.Object, e As System.EventArgs) Handles pnlPlayer.LocationChanged
        Try
            If cntPlayer IsNot Nothing Then
                cntPlayer.RepaintRenderer()
            End If
        Catch ex As Exception
            System.Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a typed speed only when Enter is pressed and the box is not blank; the text is a
    ''' percentage, so 150 gives a rate of 1.5 and 75 gives 0.75.
    ''' </summary>
    Private Sub cmbPlaybackSpeed_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles cmbPlaybackSpeed.KeyDown
        Dim dblNewPlaybackRate As Double = 0
        Try
            ' Text that CInt cannot convert throws and ends in the catch; text with a decimal part
            ' is rounded to a whole percent first.
            If cmbPlaybackSpeed.Text.Trim.Length = 0 OrElse _
                    e.KeyCode <> Keys.Enter Then Exit Sub

            ' Turn on suspend update flag.
            blSuspendUiUpdate = True

            ' Get rate.
            dblNewPlaybackRate = CInt(cmbPlaybackSpeed.Text) / 100.0#

            ' Set the rate to playback control.
            cntPlayer.PlaybackControl.PlaySpeed.PlaybackRate = dblNewPlaybackRate

            ' Turn off suspend update flag.
            blSuspendUiUpdate = False

            ' Update UI.
            UpdatePlaybackSpeedUi()
        Catch tex As Threading.ThreadAbortException
            Throw tex
        Catch ex As Exception
            ' The flag is cleared on failure too, so a bad entry does not leave UI updates
            ' suspended.
            blSuspendUiUpdate = False
            CvLog.RecordMessage(ex, "Error occurred while setting the typed playback speed.", "{4C1F8E27-93B6-4d5a-B0E2-6A7D3F19C845}")
        End Try
    End Sub

    ''' <summary>
    ''' Applies the chosen list entry with the same percent-to-rate conversion as typed input, but
    ''' only when a player is loaded, and logs errors to the console.
    ''' </summary>
    Private Sub cmbPlaybackSpeed_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbPlaybackSpeed.SelectedIndexChanged
        Dim dblNewPlaybackRate As Double = 0
        Try
            ' Ignore anything that is not selected.
            If cmbPlaybackSpeed.Text.Trim.Length <= 0 Then Exit Sub

            ' Turn on suspend update flag.
            blSuspendUiUpdate = True

            ' Get rate.
            dblNewPlaybackRate = CInt(cmbPlaybackSpeed.Text) / 100.0#

            ' Set the rate to playback control.
            If cntPlayer IsNot Nothing Then _
                cntPlayer.PlaybackControl.PlaySpeed.PlaybackRate = dblNewPlaybackRate

            ' Turn off suspend update flag.
            blSuspendUiUpdate = False

            ' Update UI.
            UpdatePlaybackSpeedUi()
        Catch tex As Threading.ThreadAbortException
            Throw tex
        Catch ex As Exception
            System.Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the player when start or end time is being edited, updates the edited time or the
    ''' pending new item's start time, and passes the chosen position on through cntTrkState.
    ''' </summary>
    Private Sub trkProgress_Scroll(sender As System.Object, e As System.EventArgs) Handles trkProgress.Scroll
        Try
            ' Obtain mutex to avoid mutliple access to this function to cause
            ' un-predicatable behaviour to player.
            mutMainProcess.WaitOne()

            ' Turn on suspend update flag.
            blSuspendUiUpdate = True

            ' If cntPlayer's current state is NOT playing, 
            ' Set cntPlayer position.
            If cntPlayer.State <> CvPlayer.PlayerState.Playing AndAlso _
                    (intCntEditField = EditField.StartTime Or _
                     intCntEditField = EditField.EndTime) Then

                ' The trackbar value is in milliseconds and the player works in 100-nanosecond
                ' ticks, so each unit is multiplied by 10000. Positions before
                ' ctrlFile.SourceVideoStartSeekingPostion are clamped to it: with that position at
                ' 5000000 and a trackbar value of 200, 2000000 is smaller, so the player goes to
                ' 5000000.
                If (trkProgress.Value * 10000L) < ctrlFile.SourceVideoStartSeekingPostion Then
                    cntPlayer.CurrentPositionIn100NanoSec = ctrlFile.SourceVideoStartSeekingPostion
                Else
                    ' A value of 1500 seeks to 15000000 ticks, 1.5 seconds.
                    cntPlayer.CurrentPositionIn100NanoSec = (trkProgress.Value * 10000L)
                End If
            End If

            ' For start time or end time edit.
            If CurrentEditMode = EditMode.Edit AndAlso _
                intCntEditField <> EditField.Unknown Then

                ' Only in Edit mode with a field chosen does the scroll change the selected item's
                ' start or end time.
                UpdateSelectedTime()

            End If

            ' Turn off suspend UI update flag.
            blSuspendUiUpdate = False

            ' blSuspendUiUpdate is cleared just before this so the editor text update is not
            ' suppressed.
            If CurrentEditMode = EditMode.Edit Or _
                CurrentEditMode = EditMode.Normal Then

                ' Update editor text when edit or normal mode.
                UpdateEditorText()

            ElseIf CurrentEditMode = EditMode.Add AndAlso _
                    cntPlayer IsNot Nothing Then

                ' When editing the start of a new item, the start follows the playhead; otherwise
                ' the start is only pulled back, so it never lies after the current position. For
                ' example, a pending start of 20 seconds and a scroll to 15 seconds moves the
                ' start to 15 seconds.
                If intCntEditField = EditField.StartTime Then
                    ' Set the value to new start time value.
                    intNxtNewStartTime = cntPlayer.CurrentPositionIn100NanoSec
                Else
                    ' Check if the current value is greater than previous time.
                    ' If smaller, set the new value.
                    If cntPlayer.CurrentPositionIn100NanoSec < intNxtNewStartTime Then
                        ' Set the value to new start time value.
                        intNxtNewStartTime = cntPlayer.CurrentPositionIn100NanoSec

                        ' The label is updated only when the start actually moved.
                        lblStartTime.Text = CvConverter.ConvertToTimeString(New TimeSpan(intNxtNewStartTime))
                    End If
                End If

            End If

            ' Send the event to child form.
            If intCntEditField = EditField.Unknown Or _
                    intCntEditField = EditField.CurrentTime Then
                ' The same clamp as above, with the clamped tick value divided by 10000 to get
                ' milliseconds again; a start seeking position of 5000000 ticks becomes the
                ' message "500".
                If (trkProgress.Value * 10000L) < ctrlFile.SourceVideoStartSeekingPostion Then
                    cntTrkState.Message = CStr(ctrlFile.SourceVideoStartSeekingPostion / 10000)
                Else
                    cntTrkState.Message = CStr(trkProgress.Value)
                End If
                ' The message is stored before the handle is set, so the position string is
                ' already in place when the signal is raised.
                cntTrkSigHandle.Set()
            ElseIf intCntEditField = EditField.StartTime AndAlso _
                    CurrentEditMode = EditMode.Add Then
                ' In Add mode the start time box and its label both show the pending new start
                ' time.
                txtStartTimeEdit.TimeTicks = intNxtNewStartTime
                lblStartTime.Text = CvConverter.ConvertToTimeString(New TimeSpan(intNxtNewStartTime))
            End If

        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while clicking current time label.", _
                                "{F0EC9D07-A6CF-441b-B8EE-E8BA3840309B}")
        Finally
            ' The mutex is released here on every path; WaitOne above has no timeout, so the mutex
            ' is always held on reaching this point.
            mutMainProcess.ReleaseMutex()
        End Try

    End Sub

    Private Sub lblPlaybackSpeedTitle_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPlaybackSpeedTitle.DoubleClick
        DisplayAdjustPlaybackSpeedRateForm()
    End Sub

    ''' <summary>
    ''' The button is disabled for the whole play or pause call so repeated clicks cannot start a
    ''' second request, and Finally enables it again even on error.
    ''' </summary>
    Private Sub btnPlayOrPause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPlayOrPause.Click
        Try
            ' Disable button until completing the whole process.
            btnPlayOrPause.Enabled = False

            If cntPlayer IsNot Nothing Then
                If cntPlayer.State = CvPlayer.PlayerState.Playing Then
                    cntPlayer.Pause()
                Else
                    cntPlayer.Play()
                    ' Starting playback moves focus to the subtitle text box so typing goes
                    ' straight into the subtitle text.
                    txtSubtitleText.Focus()
                End If
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while press play or pause button.", _
                                "{957B4C04-A517-4063-89A3-87459CEDF14C}")
        Finally
            ' Enable button.
            btnPlayOrPause.Enabled = True
        End Try
    End Sub

    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        Try
            If cntPlayer IsNot Nothing Then
                cntPlayer.Stop()
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while stop button is pressed.", _
                                "{3277F19E-2F8B-4578-9650-2340214935C6}")
        End Try
    End Sub

    ''' <summary>
    ''' Raises blSuspendDataGridUpdate for the time a grid cell is being edited, under
    ''' mutMainProcess so it does not change while another mutex holder is working; CellEndEdit
    ''' lowers it again.
    ''' </summary>
    Private Sub dgSubtitleItem_CellBeginEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles dgvSubtitleItem.CellBeginEdit
        Try
            If mutMainProcess.WaitOne Then
                Try
                    ' Turn on flag for suspend data grid data checking.
                    blSuspendDataGridUpdate = True
                Catch tex As Threading.ThreadAbortException
                    Throw tex
                Catch ex As Exception
                    CvLog.RecordMessage(ex, _
                                        "Error occurred while beginning editing the cell.", _
                                        "{80DB8005-AC5F-47df-B7B4-E51909E3E22F}")
                Finally
                    mutMainProcess.ReleaseMutex()
                End Try
            End If
        Catch tex As Threading.ThreadAbortException
            Throw tex
        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while beginning to edit cell.", _
                                "{043A0628-CC9A-429f-A4D7-51AA713B47F2}")
        End Try
    End Sub

    ''' <summary>
    ''' Pairs with CellBeginEdit: lowering the flag at the end of a cell edit lets grid data
    ''' checking resume.
    ''' </summary>
    Private Sub dgSubtitleItem_CellEndEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvSubtitleItem.CellEndEdit
        Try
            If mutMainProcess.WaitOne Then
                Try
                    ' Turn off flag for suspend data grid data checking.
                    blSuspendDataGridUpdate = False
                Catch tex As Threading.ThreadAbortException
                    Throw tex
                Catch ex As Exception
                    CvLog.RecordMessage(ex, _
                                        "Error occurred while ending editing the cell.", _
                                        "{94885290-90F6-40f9-A91D-CF576970A184}")
                Finally
                    mutMainProcess.ReleaseMutex()
                End Try
            End If
        Catch tex As Threading.ThreadAbortException
            Throw tex
        Catch ex As Exception
            CvLog.RecordMessage(ex, _
                                "Error occurred while ending editing cell.", _
                                "{08BB3017-CC2A-444d-894F-F35397790CA3}")
        End Try
    End Sub

End Class
