' Handles the subtitle editor form's user events and player callbacks: time-label clicks, the
' start, end and current-time editors, the subtitle text box, the save, cancel and undo controls,
' option windows, and player state, rate and position changes. The fields intCntEditField,
' blSuspendUiUpdate and blSuspendDataGridUpdate are shared by all of these handlers. A time
' editor's change event only acts while intCntEditField names its field. The text-change path only
' saves typed edits while blSuspendDataGridUpdate is set, and that flag is turned on when the text
' box gains focus and off by save or cancel. Handlers that change blSuspendUiUpdate save its old
' value first and restore it afterwards, so code-driven updates are not mistaken for user input.
Imports System.Runtime.InteropServices
Imports CaptureAndConvert.CaptureAndConvert
Imports CaptureAndConvert.CaptureAndConvertDialog
Imports ElvaRia.Components.FootpedalLibrary
Imports ElvaRiaPackageUtil
Imports ElvaRiaPackageUtil.CvConverter
#Const DEBUG_INFO_PRINTOUT = False


Partial Friend Class ElvaRiaSubtitleEditForm
    Inherits Form

#Region "Player Ui Events Handle"

    ''' <summary>
    ''' Opens the current-time editor over the label, filled with the player's present position.
    ''' Nothing happens if there is no player or if blDisableTimeLabelClick is set.
    ''' </summary>
    Private Sub lblCurrentTime_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCurrentTime.Click
        Try
            If cntPlayer IsNot Nothing Then
                If Not blDisableTimeLabelClick Then
                    ' Playback is paused first, so the position copied into the editor stays valid
                    ' while the user types. Otherwise the player would move past it.
                    If cntPlayer.State = PlayerControl.CvPlayer.PlayerState.Playing Then
                        cntPlayer.Pause()
                    End If
                    HindEditingTextBox()
                    txtCurrentTimeEdit.TimeTicks = cntPlayer.CurrentPositionIn100NanoSec
                    txtCurrentTimeEdit.Visible = True
                    txtCurrentTimeEdit.BringToFront()
                    ' Marking CurrentTime as the active field tells the shared time-edit logic
                    ' which editor currently has control.
                    intCntEditField = EditField.CurrentTime
                End If
            End If
        Catch ex As Threading.ThreadAbortException
            ' Thread aborts are rethrown instead of logged, so a thread that is being torn down
            ' still unwinds. Every other exception is only logged, and the form keeps running.
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while clicking current time label.",
                          "{FAD55207-5F0C-4474-9569-634A3E8BA439}")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the start-time editing controls, unless time-label clicks have been disabled.
    ''' </summary>
    Private Sub lblStartTime_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblStartTime.Click
        Try
            If Not blDisableTimeLabelClick Then
                ShowEditStartTimeControls()
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while clicking start time label.",
                          "{40F12A6B-68F0-47a9-A1B4-3041CBC4A083}")
        End Try
    End Sub

    ''' <summary>
    ''' Works as a toggle. Clicking while start time is already being edited closes the editor by
    ''' switching to Unknown, and any other state opens start-time editing.
    ''' </summary>
    Private Sub lblGrbStartTimeEdit_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblGrbStartTimeEdit.LinkClicked
        Try
            If intCntEditField <> EditField.StartTime Then
                SwitchTimeEdit(EditField.StartTime)
            Else
                SwitchTimeEdit(EditField.Unknown)
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while clicking edit start time link label.",
                          "{05C6C43A-8ADD-408f-8D7C-3152C20794BE}")
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the start-time label click, for the end time.
    ''' </summary>
    Private Sub lblEndTime_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblEndTime.Click
        Try
            If Not blDisableTimeLabelClick Then
                ShowEditEndTimeControls()
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while clicking end time label.",
                          "{2F40CDFA-C03D-47ff-920A-E4CAAD11AE4D}")
        End Try
    End Sub

    ''' <summary>
    ''' The same toggle as the start-time link. A second click on the end-time link switches editing
    ''' back to Unknown.
    ''' </summary>
    Private Sub lblGrbEndTimeEdit_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblGrbEndTimeEdit.LinkClicked
        Try
            If intCntEditField <> EditField.EndTime Then
                SwitchTimeEdit(EditField.EndTime)
            Else
                SwitchTimeEdit(EditField.Unknown)
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while clicking edit end time link label.",
                          "{CC60B2DC-7E5C-4a8f-9016-9801DC5C34E7}")
        End Try
    End Sub

    ''' <summary>
    ''' Setting the active field on focus is what allows OnStartTimeChanged to react, because that
    ''' handler ignores changes unless start time is the active field.
    ''' </summary>
    Private Sub txtStartTimeEdit_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtStartTimeEdit.GotFocus
        Console.WriteLine("txtStartTimeEdit_GotFocus")
        intCntEditField = EditField.StartTime
    End Sub

    Private Sub txtStartTimeEdit_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtStartTimeEdit.LostFocus
        Console.WriteLine("txtStartTimeEdit_LostFocus")
        ' The field is cleared only if it still says StartTime. If another editor or
        ' SwitchTimeEdit has already claimed a different field, that choice is kept.
        If intCntEditField = EditField.StartTime Then
            intCntEditField = EditField.Unknown
        End If
    End Sub

    Private Sub txtEndTimeEdit_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtEndTimeEdit.GotFocus
        Console.WriteLine("txtEndTimeEdit_GotFocus")
        ' Lets OnEndTimeChanged act on changes while this editor holds focus.
        intCntEditField = EditField.EndTime
    End Sub

    Private Sub txtEndTimeEdit_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtEndTimeEdit.LostFocus
        Console.WriteLine("txtEndTimeEdit_LostFocus")
        ' Like the start editor, it clears only its own claim and leaves any other field that was
        ' set in the meantime.
        If intCntEditField = EditField.EndTime Then
            intCntEditField = EditField.Unknown
        End If
    End Sub

    ''' <summary>
    ''' Takes mutMainProcess so the flag change and info-text refresh do not overlap other work
    ''' guarded by the same mutex. The mutex is released in Finally.
    ''' </summary>
    Private Sub txtSubtitleText_GotFocus(sender As Object, e As EventArgs) Handles txtSubtitleText.GotFocus
        Try
            mutMainProcess.WaitOne()
            ' Once this flag is set, TextChanged treats later changes as the user's own typing. It
            ' stays set until save or cancel clears it.
            blSuspendDataGridUpdate = True
            SetSubtitleEditInfoText()
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while the editor text area got focus.",
                          "{405B52FD-B91B-44a7-AEAA-4904C241DC1B}")
        Finally
            mutMainProcess.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Tab commits the current text and moves on instead of inserting a tab character. In Edit
    ''' mode, any other key reveals the undo link.
    ''' </summary>
    Private Sub txtSubtitleText_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSubtitleText.KeyDown
        Dim intCurRecordIndex As Integer = 0
        Try
            ' In Add mode, Tab saves the new item, hides the editor and sets blFirstTabPress to
            ' mark the content as tabbed out of.
            If e.KeyCode = Keys.Tab And CurrentEditMode = EditMode.Add Then
                SaveCurrentNewSubtitleItem()
                HindEditingTextBox()
                e.SuppressKeyPress = True
                blFirstTabPress = True 'mean the editing content which had been tabed out of.
            ElseIf e.KeyCode = Keys.Tab And CurrentEditMode = EditMode.Edit Then
                SaveCurrentSubtitleItemContentChange()
                HindEditingTextBox()
                ' SelectNextRecord returns the new row index. A negative result means nothing was
                ' selected, and the form stays as it is.
                intCurRecordIndex = SelectNextRecord()
                If intCurRecordIndex >= 0 Then
                    ' An index at or past the row count means the user tabbed beyond the last
                    ' item. For example, with 5 rows, index 5 switches the form to Add mode so a
                    ' new item can be typed.
                    If intCurRecordIndex >= dsSubtitle.CvSubtitleItem.Rows.Count Then
                        'Switch to add mode
                        SwitchToAddMode()
                    End If
                End If
                ' Suppressing the key press stops the Tab from reaching the text box as input.
                e.SuppressKeyPress = True
                blFirstTabPress = True
            ElseIf CurrentEditMode = EditMode.Edit Then
                ' Any other key typed in Edit mode counts as a possible change, so the undo link
                ' is shown once and stays visible.
                If Not lblUndoChanged.Visible Then
                    lblUndoChanged.Visible = True
                End If
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling text editor key down event.",
                          "{82B02D9C-C99D-4465-9B8A-88D8DDB60B11}")
        End Try
    End Sub


    Private Sub txtSubtitleText_LostFocus(sender As Object, e As EventArgs) Handles txtSubtitleText.LostFocus
    End Sub

    ''' <summary>
    ''' Turns user typing into dataset or info updates. The incoming value of blSuspendUiUpdate is
    ''' kept in blEvokeByCode and restored in Finally, so any change event raised inside this
    ''' handler is skipped as code-driven.
    ''' </summary>
    Private Sub txtSubtitleText_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSubtitleText.TextChanged
        Dim blEvokeByCode As Boolean = blSuspendUiUpdate
        Try
            If cntPlayer IsNot Nothing Then
                'This situation occurs when UpdateEditorText is called in UpdateSelectedTime.
                If Not blSuspendUiUpdate Then
                    If blSuspendDataGridUpdate Then ' To make sure it is not because user manual select rows in gridview during their playing back record
                        ' Raising the suspend flag before saving keeps nested TextChanged events,
                        ' caused by the updates below, from being handled again.
                        blSuspendUiUpdate = True
                        If CurrentEditMode = EditMode.Add Then
                            ' A negative intNxtNewStartTime means no start time has been captured
                            ' yet for the item being added. The first keystroke then starts a new
                            ' item and enables the start-time link. Later keystrokes only refresh
                            ' the info text.
                            If intNxtNewStartTime < 0 Then
                                InitiateNewSubtitleItem()
                                lblGrbStartTimeEdit.Enabled = True
                            Else
                                SetSubtitleEditInfoText()
                            End If
                        ElseIf CurrentEditMode = EditMode.Edit Then
                            ' In Edit mode, every typed change is written straight back to the
                            ' current item.
                            SaveCurrentSubtitleItemContentChange()
                        End If
                    End If
                End If
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while the editor text area content changed.",
                          "{3A2F1FD9-CD57-4166-B8C1-0CC73E94FEF2}")
        Finally
            blSuspendUiUpdate = blEvokeByCode
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the button click to StopPlayingSelectedSection, with the usual exception logging.
    ''' </summary>
    Private Sub btnStopPlayingSelectedSection_Click(sender As Object, e As EventArgs) Handles btnStopPlayingSelectedSection.Click
        Try
            StopPlayingSelectedSection()
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while pressing the stop playing selected section button.",
                          "{14A583B6-3DAC-41f0-8C55-35E71563AE2B}")
        End Try
    End Sub

    ''' <summary>
    ''' Only Edit mode has an undo. TextBox.Undo reverts the text box's last edit operation, and the
    ''' link is then hidden until the next keystroke shows it again.
    ''' </summary>
    Private Sub lblUndoChanged_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblUndoChanged.LinkClicked
        Try
            If CurrentEditMode = EditMode.Edit Then
                txtSubtitleText.Undo()
                lblUndoChanged.Visible = False
            End If
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while undoing the changes.",
                          "{B00D98BD-5DA7-4f29-AF9D-0223BD86E912}")
        End Try
    End Sub

    ''' <summary>
    ''' Commits the editor content in the way that suits the mode. Add mode inserts a new dataset
    ''' item, and Edit mode saves changes to the current one.
    ''' </summary>
    Private Sub btnSaveEdit_Click(sender As Object, e As EventArgs) Handles btnSaveEdit.Click
        Try
            If CurrentEditMode = EditMode.Add Then
                SaveNewSubtitleItemIntoDataset()
            ElseIf CurrentEditMode = EditMode.Edit Then
                SaveCurrentSubtitleItemContentChange()
            End If
            HindEditingTextBox()
            ' Clearing this flag ends the typing session that began on GotFocus, so grid and
            ' player updates are applied again.
            blSuspendDataGridUpdate = False
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while trying to save edit content.",
                          "{A880ACA2-CEEC-4ff9-91C7-A256C519DAE6}")
        End Try
    End Sub

    ''' <summary>
    ''' Discards the edit by reloading the current selection instead of saving. It then hides the
    ''' editor and ends the typing session, the same way save does.
    ''' </summary>
    Private Sub btnCancelEdit_Click(sender As Object, e As EventArgs) Handles btnCancelEdit.Click
        Try
            UpdateCurrentSelection()
            HindEditingTextBox()
            blSuspendDataGridUpdate = False
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while trying to cancel edit content.",
                          "{2C9D07D6-3FA0-4aba-8D1B-9619B7901A9A}")
        End Try
    End Sub

    ''' <summary>
    ''' Runs only while the grid has focus, so the same command does nothing while the user is
    ''' typing in the editor.
    ''' </summary>
    Private Sub OnRemoveSelectedSubtitleItems()
        ' Both suspend flags are saved here and restored in Finally. This way the method can set
        ' them for its own work without changing the caller's state, even if removal throws.
        Dim blEvokeByCode As Boolean = blSuspendUiUpdate
        Dim blEvokeFromDataGridView As Boolean = blSuspendDataGridUpdate
        Try
            If dgvSubtitleItem.Focused Then
                ' Grid updates are suspended before the rows are removed. The UI is suspended
                ' before the editor is cleared, so clearing the text does not trigger saves
                ' through TextChanged.
                blSuspendDataGridUpdate = True
                RemoveSelectedSubtitleItems()
                blSuspendUiUpdate = True
                ClearEditorContent()
                UpdateCurrentSelection()
                If cntPlayer IsNot Nothing Then
                    ' The renderer is repainted so that removed items stop appearing on the video.
                    cntPlayer.RepaintRenderer()
                End If
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while removing selected subtitle items.",
                          "{8F2EE81C-7B4A-45c8-938F-0F97FE780A70}")
        Finally
            blSuspendDataGridUpdate = blEvokeFromDataGridView
            blSuspendUiUpdate = blEvokeByCode
        End Try
    End Sub

    Private Sub OnSelectAllSubtitleItems()
        dgvSubtitleItem.SelectAll()
    End Sub

    Private Sub OnDeselectSubtitleItems()
        dgvSubtitleItem.ClearSelection()
    End Sub

    ''' <summary>
    ''' Maps a form type ID to a new instance of the matching option form. An unknown ID, or an
    ''' exception while the form is being built, returns Nothing.
    ''' </summary>
    Private Function GetFormByTypeID(ByVal lpStrFormTypeID As String) As Form
        Dim objCurForm As Form = Nothing

        Try
            Select Case lpStrFormTypeID
                Case "{913B53B8-7662-47d3-8C5E-8D097BCE6007}" 'Playback
                    objCurForm = New frmPlayback
                Case "{D8D6C207-B99B-4384-9861-9448D722614F}" 'Navigation
                    objCurForm = New frmNavigation
                Case "{8DA4E4B0-6A54-42b3-BEFF-F1B7CFD6B2EB}" 'Preference
                    objCurForm = New frmPreference
            End Select
            Return objCurForm
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while getting form by form type ID." & vbNewLine &
                              "Form Type ID: " & lpStrFormTypeID,
                          "{D94B84DB-203F-4d25-9C03-6D04876E2686}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Keeps one window per type ID. Owned forms are found through their Tag, a live match is
    ''' reused, and a new form is created only when none is found.
    ''' </summary>
    Private Sub DisplayOptionForm(ByVal lpStrFormTypeID As String)
        Dim frmCurOption As Form = Nothing

        Try
            ' Each owned form is checked in its own Try, so one form that fails the check is
            ' logged and skipped without stopping the search. If several forms match, the last one
            ' found is used.
            For Each frmOwnedForm As Form In OwnedForms
                Try
                    If Not frmOwnedForm.Disposing AndAlso Not frmOwnedForm.IsDisposed Then
                        If CType(frmOwnedForm.Tag, String) = lpStrFormTypeID Then
                            frmCurOption = frmOwnedForm
                        End If
                    End If
                Catch ex As Threading.ThreadAbortException
                    Throw ex
                Catch ex As Exception
                    CvLog.RecordMessage(ex, "Error occurred while getting opened option form." & vbNewLine &
                            "Form ID: " & lpStrFormTypeID,
                                  "{B0F33435-0AE4-461f-8890-D5C4375295F8}")
                End Try
            Next
            If frmCurOption Is Nothing Then
                frmCurOption = GetFormByTypeID(lpStrFormTypeID)
                If frmCurOption IsNot Nothing Then
                    ' Forms that implement the controller interfaces are given the shared player
                    ' and text controller before they are shown. Other forms get no such wiring.
                    If TypeOf frmCurOption Is ICvPlayerController Then
                        CType(frmCurOption, ICvPlayerController).MainPlayer = cntPlayer
                    End If

                    If TypeOf frmCurOption Is ICvTextController Then
                        CType(frmCurOption, ICvTextController).TextController = ctrlText
                    End If

                    frmCurOption.StartPosition = FormStartPosition.CenterScreen
                    ' The type ID is stored in Tag so that the search loop above finds this form
                    ' on the next request.
                    frmCurOption.Tag = lpStrFormTypeID
                    AddOwnedForm(frmCurOption)
                    frmCurOption.Show()
                End If
            Else
                frmCurOption.WindowState = FormWindowState.Normal
                ' Centres the existing form on the primary screen. For example, a 600-pixel-wide
                ' form on a 1920-pixel screen gets Left 660, and on a 1921-pixel screen, 660.5
                ' rounds to 660 because CInt rounds halves to even.
                frmCurOption.Left = CInt((Screen.PrimaryScreen.Bounds.Width - frmCurOption.Width) / 2)
                frmCurOption.Top = CInt((Screen.PrimaryScreen.Bounds.Height - frmCurOption.Height) / 2)
                frmCurOption.Activate()
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while displaying an option form." & vbNewLine &
                              "Form ID: " & lpStrFormTypeID,
                          "{03A1437D-EA67-4209-9774-A58C921DF3CA}")

        End Try
    End Sub

    ''' <summary>
    ''' Opens or reuses the playback option form through its type ID.
    ''' </summary>
    Private Sub DisplayAdjustPlaybackSpeedRateForm()
        DisplayOptionForm("{913B53B8-7662-47d3-8C5E-8D097BCE6007}") 'Playback
    End Sub

    Private Sub DisplayAdjustNavigationSpeedForm()
        DisplayOptionForm("{D8D6C207-B99B-4384-9861-9448D722614F}") 'Navigation
    End Sub

    Private Sub DisplayPreferenceOptionForm()
        DisplayOptionForm("{8DA4E4B0-6A54-42b3-BEFF-F1B7CFD6B2EB}") 'Preference
    End Sub

    ''' <summary>
    ''' Responds to every player state change. It hides the editor, sets
    ''' ctrlPlayback.PauseMonitoring and refreshes the playback controls. Only the Stopped state
    ''' also resets the position.
    ''' </summary>
    Private Sub OnPlayerStateChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            HindEditingTextBox()
            ctrlPlayback.PauseMonitoring = True
            If cntPlayer IsNot Nothing Then
                If cntPlayer.State <> PlayerControl.CvPlayer.PlayerState.Playing AndAlso
                   cntPlayer.State <> PlayerControl.CvPlayer.PlayerState.Paused Then
                    ' Playing and Paused leave the position alone. Stopped refreshes the grid
                    ' selection, unless a typing session has grid updates suspended, and then
                    ' rewinds to position 0.
                    If cntPlayer.State = PlayerControl.CvPlayer.PlayerState.Stopped Then
                        If Not blSuspendDataGridUpdate Then
                            UpdateCurrentSelection()
                        End If
                        ' Set the player to start position of video
                        cntPlayer.CurrentPositionIn100NanoSec = 0
                    End If
                End If
            End If

            UpdatePlaybackUi() ' change controls display according the new state to playback
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling cntPlayer state changed event.",
                          "{B9341C2C-9CEA-4571-A743-FA4DD3ECB13B}")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the speed display in step with the player whenever the rate changes.
    ''' </summary>
    Private Sub OnPlaybackRateChanged(sender As Object, e As EventArgs)
        Try
            UpdatePlaybackSpeedUi()
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling playback rate change event.",
                          "{A2813B5A-87BD-4b16-B7A1-537D9B99F058}")
        End Try
    End Sub


    ''' <summary>
    ''' Unlike the start and end editors, this one does not check intCntEditField. Every change is
    ''' clamped and then sent to UpdatePlayerCurrentPosition.
    ''' </summary>
    Private Sub OnCurrentTimeChanged(ByVal sender As Object, ByVal e As CvEventArgs)
        Try
            If cntPlayer IsNot Nothing Then
                ' Clamps the typed time into the playable range before seeking. Only the first
                ' failing check applies: a negative value becomes the start seeking position.
                If txtCurrentTimeEdit.TimeTicks < 0 Then
                    txtCurrentTimeEdit.TimeTicks = ctrlFile.SourceVideoStartSeekingPostion
                Else
                    If txtCurrentTimeEdit.TimeTicks > cntPlayer.DurationIn100NanoSec Then
                        txtCurrentTimeEdit.TimeTicks = cntPlayer.DurationIn100NanoSec
                    Else
                        ' For example, with a start seeking position of 20,000,000 ticks and a
                        ' duration of 600,000,000, a value of 10,000,000 becomes 20,000,000, and
                        ' 700,000,000 becomes 600,000,000.
                        If txtCurrentTimeEdit.TimeTicks < ctrlFile.SourceVideoStartSeekingPostion Then
                            txtCurrentTimeEdit.TimeTicks = ctrlFile.SourceVideoStartSeekingPostion
                        End If
                    End If
                End If

                UpdatePlayerCurrentPosition(sender, txtCurrentTimeEdit.TimeTicks)
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling current time changed event.",
                          "{5CB9BBEA-31C8-4205-AF67-924088B7DBB4}")
        End Try
    End Sub

    ''' <summary>
    ''' Used only while start time is the active edit field, so values set in code while another
    ''' field is active do not move the player.
    ''' </summary>
    Private Sub OnStartTimeChanged(ByVal sender As Object, ByVal e As CvEventArgs)
        Try
            ' Set cntPlayer current position to selection start time.
            If cntPlayer IsNot Nothing AndAlso
               intCntEditField = EditField.StartTime Then
                ' Uses the same clamping as the current-time editor, between the start seeking
                ' position and the duration, before the value is used for seeking.
                If txtStartTimeEdit.TimeTicks < 0 Then
                    txtStartTimeEdit.TimeTicks = ctrlFile.SourceVideoStartSeekingPostion
                Else
                    If txtStartTimeEdit.TimeTicks > cntPlayer.DurationIn100NanoSec Then
                        txtStartTimeEdit.TimeTicks = cntPlayer.DurationIn100NanoSec
                    Else
                        If txtStartTimeEdit.TimeTicks < ctrlFile.SourceVideoStartSeekingPostion Then
                            txtStartTimeEdit.TimeTicks = ctrlFile.SourceVideoStartSeekingPostion
                        End If
                    End If
                End If

                ' The player seeks to the new start so the user sees the frame at that time.
                cntPlayer.CurrentPositionIn100NanoSec = txtStartTimeEdit.TimeTicks

                ' Edit mode applies the time to the selected item and refreshes the text and the
                ' playback section. Add mode only records the start in intNxtNewStartTime, which
                ' TextChanged checks, and shows it on the label.
                If CurrentEditMode = EditMode.Edit Then
                    UpdateSelectedTime()
                    UpdateEditorText()
                    UpdateSelectedPlayingbackSection()
                ElseIf CurrentEditMode = EditMode.Add Then
                    intNxtNewStartTime = txtStartTimeEdit.TimeTicks
                    lblStartTime.Text = CvConverter.ConvertToTimeString(txtStartTimeEdit.Time)
                End If
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling start time changed event.",
                          "{93F73CCC-0572-45ce-BB4B-A069AC4E8D24}")
        End Try
    End Sub

    ''' <summary>
    ''' Finishing the edit clears the active field by switching to Unknown, which ends the link
    ''' toggle as well.
    ''' </summary>
    Private Sub OnStartTimeEditingComplete(sender As Object, e As CvEventArgs)
        Try
            SwitchTimeEdit(EditField.Unknown)
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while start time edit complete.",
                          "{4835CF0A-A09B-4f33-A075-08BCAB6B4EBB}")
        End Try
    End Sub

#Region "End Time Edit Event Handle"
    ''' <summary>
    ''' Used only while end time is the active field. Edit and Add modes are handled the same way
    ''' here.
    ''' </summary>
    Private Sub OnEndTimeChanged(ByVal sender As Object, ByVal e As CvEventArgs)
        Try
            If cntPlayer IsNot Nothing AndAlso
               intCntEditField = EditField.EndTime Then

                ' The lower bound here is 0, not the start seeking position. A negative value
                ' becomes 0, and a value past the duration becomes the duration.
                If txtEndTimeEdit.TimeTicks < 0 Then
                    txtEndTimeEdit.TimeTicks = 0
                Else
                    If txtEndTimeEdit.TimeTicks > cntPlayer.DurationIn100NanoSec Then
                        txtEndTimeEdit.TimeTicks = cntPlayer.DurationIn100NanoSec
                    End If
                End If

                ' The player seeks to the new end time, and then the selection, the editor text
                ' and the playing section are refreshed from it.
                cntPlayer.CurrentPositionIn100NanoSec = txtEndTimeEdit.TimeTicks

                UpdateSelectedTime()
                UpdateEditorText()
                UpdateSelectedPlayingbackSection()
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling end time changed event.",
                          "{A4C33816-70BE-44fc-BC46-41D5A8DC9148}")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the active field when end-time editing completes.
    ''' </summary>
    Private Sub OnEndTimeEditingComplete(ByVal sender As Object, ByVal e As CvEventArgs)
        Try
            SwitchTimeEdit(EditField.Unknown)
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while end time edit complete.",
                          "{C88AE9EB-C452-41df-8E6B-00C826C07117}")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Passes other components' position requests to UpdatePlayerCurrentPosition and logs any
    ''' failure, so the request does not bring down the form.
    ''' </summary>
    Private Sub OnRequestPlayerCurrentPositionUpdate(ByVal sender As Object, ByVal value As Object)
        Try
            UpdatePlayerCurrentPosition(sender, value)
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling cntPlayer current position update request.",
                          "{71B60B6F-4C4E-4251-AC8F-761C4675D559}")
        End Try
    End Sub

    ''' <summary>
    ''' Passes state change requests to UpdatePlayerPlaybackState, with the same logging wrapper.
    ''' </summary>
    Private Sub OnRequestPlayerStateUpdate(ByVal sender As Object, ByVal value As Object)
        Try
            UpdatePlayerPlaybackState(sender, value)
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling cntPlayer current state update request.",
                          "{7CE6B7A5-4BD6-49d4-AB87-3AE31861817D}")
        End Try
    End Sub

#End Region

End Class
