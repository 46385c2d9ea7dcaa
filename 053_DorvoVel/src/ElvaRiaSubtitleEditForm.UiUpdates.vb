' Keeps the subtitle editor form's player-driven UI in step with playback. Wait and timer
' callbacks move the track bar, seek the player, and select the grid row and editor text for the
' subtitle under the current position. Methods that can be entered from another thread post
' themselves back to the UI thread with BeginInvoke and return at once. The form flags
' blSuspendUiUpdate and blSuspendDataGridUpdate are raised around updates and restored in Finally
' blocks, so the selection and position changes an update makes do not start another sync;
' mutMainProcess serializes the grid sync and the editor refresh. Subtitle text containing
' <i>...</i> tags is drawn into a rich text box as regular and italic runs.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports ElvaRia.Components.FootpedalLibrary
Imports ElvaRiaPackageUtil
Imports DorvoVel.CvSubtitleSet
Imports DorvoVel.My.ElvaRia.Components
Imports DorvoVel.PlayerControl
Imports DorvoVel.PlayerControl.CvPlayer
Imports ElvaRia.Components.CommonFolder


Partial Class ElvaRiaSubtitleEditForm
    Inherits System.Windows.Forms.Form

#Region "Player control event handler"
    ''' <summary>
    ''' Handle playback controller's finish section control event under the title mode when clicking the Play Title button.
    ''' </summary>
    Private Sub OnPlaybackControlFinishSectionPlayback(ByVal sender As Object, ByVal e As CvEventArgs)

        Dim lpPlaybackController As PlaybackController = Nothing

        Try

            ' Nothing can be done without a sender or a player; the type check below keeps the
            ' following cast from throwing.
            If sender Is Nothing Or cntPlayer Is Nothing Then
                Exit Sub
            End If

            If Not TypeOf (sender) Is PlaybackController Then
                Exit Sub
            End If

            lpPlaybackController = CType(sender, PlaybackController)

            ' Pausing only a playing player stops playback at the section end rather than letting
            ' it run past it.
            If cntPlayer.State = DorvoVel.PlayerControl.CvPlayer.PlayerState.Playing Then

                cntPlayer.Pause()

            End If

            ' The target is the section's end, start plus length: a section starting at 100 with
            ' length 50 moves the player to 150, in the controller's units.
            UpdatePlayerCurrentPosition(sender, lpPlaybackController.SelectedSectionStart + lpPlaybackController.SelectedSectionLength)
            ' Once the player has moved, the grid and editor are resynced to the subtitle at the
            ' new position.
            UpdateDataGridViewByPlayerCurrentPosition()

        Catch exThreadAbortEx As ThreadAbortException

            ' ThreadAbortException is rethrown so the general handler below does not swallow a
            ' thread abort; the other handlers in this class follow the same pattern.
            Throw exThreadAbortEx

        Catch exException As Exception

            CvLog.RecordMessage(exException, _
                "Error occurred while handling playback controller finishes section playback event.", _
                "{2F90ACFD-021D-4d7d-997D-149772A55072}")

        End Try

    End Sub

#End Region

#Region "Set process function call back"

    ''' <summary>
    ''' Called when subtitle bar timed out or was fired by another thread
    ''' </summary>
    Private Sub WaitForSubtitleBarCallbackOrTimeout(ByVal lpState As Object, ByVal blIsTimeout As Boolean)

        Try

            ' A timeout does nothing here; only a signalled call can carry a message to show.
            If blIsTimeout = False Then

                If lpState IsNot Nothing Then

                    If lpState Is Nothing = False AndAlso TypeOf (lpState) Is CvEventArgs Then

                        ' UpdateControlRichText marshals to the UI thread itself and renders any
                        ' <i> tags in the message as italic.
                        UpdateControlRichText(txtSubtitlePreview, CType(lpState, CvEventArgs).Message)

                    End If

                End If

            End If

        Catch exThreadAbortEx As Threading.ThreadAbortException

            Throw exThreadAbortEx

        Catch exException As Exception

            CvLog.RecordMessage(exException, _
                "Error occurred while handling subtitle bar callback or timeout event.", _
                "{B1D857C5-BC45-4a07-AE23-7471FB1B3B67}")

        End Try

    End Sub

    ''' <summary>
    ''' Called when trackbar timed out or was fired by another thread
    ''' </summary>
    Private Sub WaitForTrackBarCallbackOrTimeout(ByVal lpState As Object, ByVal blIsTimeout As Boolean)

        Dim lpEventArgs As CvEventArgs = Nothing

        Try

            ' All work is skipped while another update holds blSuspendUiUpdate, and when there is
            ' no player.
            If blSuspendUiUpdate = False Then

                If cntPlayer IsNot Nothing Then

                    ' A timeout is the periodic tick: it only refreshes the track bar from the
                    ' player's position.
                    If blIsTimeout = True Then

                        'looping timer timeup
                        UpdateTrackBarValue()

                    Else

                        ' A signalled call carries a track bar value in milliseconds in Message;
                        ' any other state type makes DirectCast throw, and the handler below logs
                        ' it.
                        lpEventArgs = DirectCast(lpState, CvEventArgs)

                        ' Both sides are compared in seconds: Message 90500 gives 90.5 s, and a
                        ' duration of 1,200,000,000 ticks gives 120 s, so the seek goes ahead.
                        If CType(lpEventArgs.Message, Integer) / 1000 <= cntPlayer.DurationIn100NanoSec / (10 ^ 7) Then
                            ' The milliseconds become 100 ns ticks: 10,000,000 * 90500 / 1000 =
                            ' 905,000,000. A position past the duration is ignored, but the grid
                            ' below is still resynced.
                            cntPlayer.CurrentPositionIn100NanoSec = CType(10000000L * CType(lpEventArgs.Message, Integer) / 1000, Long)
                        End If

                        UpdateDataGridViewByPlayerCurrentPosition()

                    End If

                End If

            End If

        Catch exThreadAbortEx As Threading.ThreadAbortException

            Throw exThreadAbortEx

        Catch exException As Exception

            CvLog.RecordMessage(exException, _
                "Error occurred while handling trackbar callback or timeout event.", _
                "{9210C09E-FF69-462e-B973-4B5B00900C0A}")

        End Try

    End Sub

    ''' <summary>
    ''' Only timeout ticks do anything here; a signalled call is ignored. Each tick resyncs the grid
    ''' to the player unless UI or grid updates are suspended.
    ''' </summary>
    Private Sub WaitForDataGridViewCallbackOrTimeout(ByVal lpState As Object, ByVal blIsTimeout As Boolean)

        Try

            If blSuspendUiUpdate = False Then

                If cntPlayer IsNot Nothing Then

                    If blIsTimeout = True Then

                        If Not blSuspendDataGridUpdate Then
                            UpdateDataGridViewByPlayerCurrentPosition()
                        End If

                    End If

                End If

            End If

        Catch exThreadAbortEx As Threading.ThreadAbortException

            Throw exThreadAbortEx

        Catch exException As Exception

            CvLog.RecordMessage(exException, _
                "Error occurred while handling datagrid view callback or timeout event.", _
                "{5CFBE7FD-CCEA-466f-B23A-DBF965B977FD}")

        End Try

    End Sub

#End Region

#Region "Playback Control Routines"

    ''' <summary>
    ''' Initialize state and values of playback speed controls.
    ''' </summary>
    Private Sub InitializePlaybackSpeedControls()

        Try

            ' Clearing first keeps a repeated initialization from adding the values twice.
            cmbPlaybackSpeed.Items.Clear()
            ' The values run from 40 to 160 in steps of 15, with 100 in the middle.
            cmbPlaybackSpeed.Items.Add(40)
            cmbPlaybackSpeed.Items.Add(55)
            cmbPlaybackSpeed.Items.Add(70)
            cmbPlaybackSpeed.Items.Add(85)
            cmbPlaybackSpeed.Items.Add(100)
            cmbPlaybackSpeed.Items.Add(115)
            cmbPlaybackSpeed.Items.Add(130)
            cmbPlaybackSpeed.Items.Add(145)
            cmbPlaybackSpeed.Items.Add(160)

            UpdatePlaybackSpeedUi()

        Catch exThreadAbortEx As Threading.ThreadAbortException

            Throw exThreadAbortEx

        Catch exException As Exception

            CvLog.RecordMessage(exException, _
                "Error occurred while initializing playback speed controls.", _
                "{1A8D419B-24F6-45f9-AB3D-1C1155D1308C}")

        End Try

    End Sub

    ''' <summary>
    ''' Recomputes the track bar and the time labels from the player's position.
    ''' </summary>
    Private Sub UpdateTrackBarValue()

        Try

            If Me.InvokeRequired Then

                ' From a worker thread the call is posted to the UI thread and this call returns
                ' without touching any control.
                Me.BeginInvoke(New ProcedureDelegate(AddressOf UpdateTrackBarValue))

            Else

                Dim intTrackBarValue As Integer = 0

                ' Nothing is refreshed while btnRefresh is disabled.
                If btnRefresh.Enabled = False Then
                    Exit Sub
                End If

                Try

                    ' A position before the source's start seeking position is shown as that
                    ' start, so the bar never goes below it.
                    If cntPlayer.CurrentPositionIn100NanoSec < ctrlFile.SourceVideoStartSeekingPostion Then
                        ' Ticks become milliseconds, the same unit the track bar callback reads
                        ' back: 905,000,000 / 10^7 * 1000 = 90,500.
                        intTrackBarValue = CType(ctrlFile.SourceVideoStartSeekingPostion / (10 ^ 7) * 1000, Integer)
                    Else
                        intTrackBarValue = CType(cntPlayer.CurrentPositionIn100NanoSec / (10 ^ 7) * 1000, Integer)
                    End If

                    ' A value outside the bar's range leaves both the bar and the current-time
                    ' label unchanged. The label shows the player's real position, not the clamped
                    ' one.
                    If (intTrackBarValue >= 0) And (intTrackBarValue <= trkProgress.Maximum) Then
                        trkProgress.Value = intTrackBarValue
                        lblCurrentTime.Text = CvConverter.ConvertToTimeString(New TimeSpan(cntPlayer.CurrentPositionIn100NanoSec))
                    End If

                    ' The duration label is refreshed even when the bar value is out of range.
                    lblDuration.Text = CvConverter.ConvertToTimeString(New TimeSpan(cntPlayer.DurationIn100NanoSec))

                Catch exThreadAbortEx As Threading.ThreadAbortException

                    Throw exThreadAbortEx

                Catch exException As Exception

                    CvLog.RecordMessage(exException, _
                        "Error occurred while updating the track bar value.", _
                        "{639B4CB1-16CD-481d-8622-177AF3143E33}")

                End Try

            End If

        Catch exThreadAbortEx As Threading.ThreadAbortException

            Throw exThreadAbortEx

        Catch exException As Exception

            CvLog.RecordMessage(exException, _
                "Error occurred while updating the track bar value.", _
                "{C1B1EC23-A1D1-435a-B494-56FCE12FCBF7}")

        End Try

    End Sub

    ''' <summary>
    ''' Finds the subtitle item under the player's position, loads it into the editor when it
    ''' differs from the loaded row in Edit mode, and selects its grid row.
    ''' </summary>
    Private Sub UpdateDataGridViewByPlayerCurrentPosition()

        ' The caller's value is saved so the Finally restores it rather than forcing False.
        Dim blOriginalSuspendUiUpdateStatus As Boolean = blSuspendUiUpdate
        Dim blIsTextUiReloadNeeded As Boolean = False
        Dim intCurrentSubtitleItemIndex As Integer = 0
        Dim lngCurrentPositionIn100NanoSec As Long = 0
        Dim lpSubtitleItemRow As CvSubtitleSet.CvSubtitleItemRow = Nothing

        Try

            If cntPlayer Is Nothing Or dsSubtitle Is Nothing Then
                Exit Sub
            End If

            '' good: avoiding case when source and translation are snapped to different positions
            If blSuspendUiUpdate Then
                Exit Sub
            End If

            If blSuspendDataGridUpdate Then
                Exit Sub
            End If

            ' WaitOne with no timeout blocks until this thread owns the mutex. The exits above run
            ' before the mutex is taken, so they need no release.
            If mutMainProcess.WaitOne() = False Then
                Exit Sub
            End If

            ' Every exit inside this Try, the early Exit Subs included, passes through the Finally
            ' that restores the flag and releases the mutex.
            Try

                ' While this flag is raised, UpdateEditorText and any nested call of this method
                ' return at once, so the selection changes below cannot start another sync.
                blSuspendUiUpdate = True

                ' When more than one row is selected, the grid selection is left as it is.
                If dgvSubtitleItem.SelectedRows.Count > 1 Then
                    Exit Sub
                End If

                lngCurrentPositionIn100NanoSec = cntPlayer.CurrentPositionIn100NanoSec

                ' The returned index is range-checked below against the table's row count before
                ' it is used.
                intCurrentSubtitleItemIndex = Me.GetSubtitleItemIndexByPosition(lngCurrentPositionIn100NanoSec)

                '' in loop mode need this
                If intCurrentSubtitleItemIndex < 0 Then
                    Exit Sub
                ElseIf intCurrentSubtitleItemIndex >= dsSubtitle.CvSubtitleItem.Rows.Count Then
                    Exit Sub
                End If

                ' The row is taken from the table's Rows by index, not through the bound view.
                lpSubtitleItemRow = CType(dsSubtitle.CvSubtitleItem.Rows(intCurrentSubtitleItemIndex), CvSubtitleSet.CvSubtitleItemRow)

                ' The Tag holds the row that is loaded in the editor. An empty Tag forces a load;
                ' a Tag of another type never does.
                If txtSubtitleText.Tag Is Nothing Then

                    blIsTextUiReloadNeeded = True

                ElseIf TypeOf (txtSubtitleText.Tag) Is CvSubtitleSet.CvSubtitleItemRow Then

                    If CType(txtSubtitleText.Tag, CvSubtitleSet.CvSubtitleItemRow).Equals(lpSubtitleItemRow) = False Then
                        blIsTextUiReloadNeeded = True
                    End If

                Else

                    ''Display nothing when changes are not saved.

                End If

                ' The editor is reloaded only in Edit mode. The grid selection below happens in
                ' every mode.
                If blIsTextUiReloadNeeded And CurrentEditMode = EditMode.Edit Then

                    'update selected time info be current
                    UpdateControlText(lblStartTime, lpSubtitleItemRow.StartTimeString)
                    UpdateControlText(lblEndTime, lpSubtitleItemRow.EndTimeString)

                    'update edit box info be current
                    UpdateControlText(txtSubtitleText, lpSubtitleItemRow.Content)
                    ' Storing the row in the Tag lets the next tick see the same row and skip the
                    ' reload.
                    txtSubtitleText.Tag = lpSubtitleItemRow

                End If

                ' SelectDataGridViewRecord does nothing while blSuspendDataGridUpdate is raised,
                ' and it leaves a row that is already the only selection alone.
                SelectDataGridViewRecord(Me, intCurrentSubtitleItemIndex)

            Catch exThreadAbortEx As Threading.ThreadAbortException

                Throw exThreadAbortEx

            Catch exException As Exception

                CvLog.RecordMessage(exException, _
                    "Error occurred while updating the data grid view.", _
                    "{35CA43F9-8E52-4f3a-9FC5-3833D23BBEAA}")

            Finally

                blSuspendUiUpdate = blOriginalSuspendUiUpdateStatus
                mutMainProcess.ReleaseMutex()

            End Try

        Catch exThreadAbortEx As Threading.ThreadAbortException

            Throw exThreadAbortEx

        Catch exException As Exception

            CvLog.RecordMessage(exException, _
                "Error occurred while updating the data grid view.", _
                "{4B9F2292-C6DF-4c07-AD23-FBE9D92126D9}")

        End Try

    End Sub

    ''' <summary>
    ''' Update control text value in a thread safe way.
    ''' </summary>
    Private Sub UpdateControlText(ByVal sender As Object, ByVal value As Object)

        ' From another thread the sender and value are packed into an array and posted to the UI
        ' thread through a two-argument delegate.
        Try

            '' if the routine initialized from other thread, then execute it asynchronically in UI thread
            If Me.InvokeRequired = True Then

                Dim lpArguments() As Object = {sender, value}

                Me.BeginInvoke(New ProcedureWithParaDelegate(AddressOf UpdateControlText), lpArguments)

            Else

                '' UI thread
                Dim strText As String = String.Empty

                Try

                    ' Only a Control sender with a String value is applied; any other pair is
                    ' ignored without logging.
                    If (sender Is Nothing Or value Is Nothing) = False Then

                        If TypeOf sender Is Control And TypeOf value Is String Then

                            Dim lpControl As Control = CType(sender, Control)
                            strText = CType(value, String)
                            lpControl.Text = strText

                        End If

                    End If

                Catch exThreadAbortEx As Threading.ThreadAbortException

                    Throw exThreadAbortEx

                Catch exException As Exception

                    CvLog.RecordMessage(exException, _
                        "Error occurred while updating control text.", _
                        "{D568FD5A-7F41-426c-B207-569ECB1B0A38}")

                End Try

            End If

        Catch exThreadAbortEx As Threading.ThreadAbortException

            Throw exThreadAbortEx

        Catch exException As Exception

            CvLog.RecordMessage(exException, _
                "Error occurred while updating the control text.", _
                "{1340F84B-0175-4583-B2A6-E0EDD9AD5FE0}")

        End Try

    End Sub

    ''' <summary>
    ''' Update control rich text value in a thread safe way.
    ''' </summary>
    Private Sub UpdateControlRichText(ByVal sender As Object, ByVal value As Object)

        Try

            If sender IsNot Nothing Then

                ' Only a RichTextBox sender is handled, and the check runs before marshalling, so
                ' other senders are dropped on any thread.
                If TypeOf (sender) Is RichTextBox Then

                    '' if the routine initialized from other thread, then execute it asynchronically in UI thread
                    If Me.InvokeRequired = True Then

                        Dim lpArguments() As Object = {sender, value}

                        Me.BeginInvoke(New ProcedureWithParaDelegate(AddressOf UpdateControlRichText), lpArguments)

                    Else

                        Dim intCurrentIndex As Integer = -1
                        Dim intLastIndex As Integer = -1
                        Dim strTarget As String = String.Empty
                        Dim strText As String = String.Empty

                        '' UI thread
                        Dim lpRichTextBoxControl As RichTextBox = Nothing

                        Try

                            If (sender Is Nothing Or value Is Nothing) = False Then

                                lpRichTextBoxControl = CType(sender, RichTextBox)
                                ' A value that is not a String makes this cast throw, and the
                                ' inner handler writes the error to the console.
                                strTarget = CType(value, String).Trim()

                                If lpRichTextBoxControl.Tag IsNot Nothing Then

                                    If TypeOf lpRichTextBoxControl.Tag Is String Then

                                        ' The Tag caches the last rendered trimmed text. An
                                        ' identical string, compared case-sensitively, leaves the
                                        ' box as it is: Exit Try skips the clear, the render and
                                        ' the Tag update.
                                        If String.Compare(CType(lpRichTextBoxControl.Tag, String), strTarget, False) = 0 Then
                                            ''both stings the same, no need to reload
                                            Exit Try
                                        End If

                                    End If

                                End If

                                lpRichTextBoxControl.Clear()

                                ' intLastIndex is -1 before any tag is found and afterwards is the
                                ' index of the last "</i>"; the +4 and +3 offsets skip the
                                ' four-character closing tag and the three-character opening tag.
                                ' For "a <i>b</i> c" the runs are "a " regular, "b" italic and "
                                ' c" regular.
                                While intLastIndex < strTarget.Length

                                    If intLastIndex >= 0 Then
                                        ' The search for the next opening tag starts at the
                                        ' previous closing tag.
                                        intCurrentIndex = strTarget.IndexOf("<i>", intLastIndex)
                                    Else
                                        intCurrentIndex = strTarget.IndexOf("<i>")
                                    End If

                                    '' no more italic part
                                    If intCurrentIndex < 0 Then

                                        '' firstly take the nontagged part
                                        If intLastIndex >= 0 Then
                                            ' There are no more opening tags, so everything after
                                            ' the last "</i>", or the whole text if none was seen,
                                            ' is the final regular run.
                                            strText = strTarget.Substring(intLastIndex + 4)
                                        Else
                                            strText = strTarget
                                        End If

                                        ' Moving intLastIndex to the length ends the loop. Empty
                                        ' text also ends here, because AppendSubtitleText skips
                                        ' the empty run.
                                        intLastIndex = strTarget.Length

                                        '' then append the nontagged part
                                        AppendSubtitleText(lpRichTextBoxControl, strText, FontStyle.Regular)

                                    Else

                                        If intLastIndex >= 0 Then
                                            ' The regular run lies between the end of the previous
                                            ' "</i>" and this "<i>"; in the example, Substring(0,
                                            ' 2) gives "a ".
                                            strText = strTarget.Substring(intLastIndex + 4, intCurrentIndex - (intLastIndex + 4))
                                        Else
                                            strText = strTarget.Substring(0, intCurrentIndex - 0)
                                        End If

                                        '' firstly append the nontagged part
                                        AppendSubtitleText(lpRichTextBoxControl, strText, FontStyle.Regular)

                                        '' find next italic part
                                        intLastIndex = strTarget.IndexOf("</i>", intCurrentIndex)

                                        If intLastIndex >= 0 Then
                                            strText = strTarget.Substring(intCurrentIndex + 3, intLastIndex - (intCurrentIndex + 3))
                                        Else
                                            ' An unclosed "<i>" makes the rest of the text italic
                                            ' and ends the loop.
                                            strText = strTarget.Substring(intCurrentIndex + 3)
                                            intLastIndex = strTarget.Length
                                        End If

                                        '' then append the tagged italic part
                                        AppendSubtitleText(lpRichTextBoxControl, strText, FontStyle.Italic)

                                    End If

                                End While

                                '' avoid repadition
                                lpRichTextBoxControl.Tag = strTarget

                            End If

                        Catch exException As Exception

                            ' Errors inside the render go to the console, not to CvLog.
                            Console.WriteLine(exException.ToString())

                        End Try

                    End If

                End If

            End If

        Catch exThreadAbortEx As Threading.ThreadAbortException

            Throw exThreadAbortEx

        Catch exException As Exception

            CvLog.RecordMessage(exException, _
                "Error occurred while updating control rich text.", _
                "{82639DD2-9795-4ddf-A96A-11C3C39DDFE0}")

        End Try

    End Sub

    ''' <summary>
    ''' Append subtitle text to rich text box in a thread safe way.
    ''' </summary>
    Private Sub AppendSubtitleText(ByVal lpCtrlRichTextBox As RichTextBox, ByVal lpStrText As String, ByVal intFontStyle As FontStyle)

        ' Appends one run and styles only that run, by selecting the newly added range and then
        ' setting its alignment and font.
        Dim intPrevTextLen As Integer = 0

        Try

            If (lpCtrlRichTextBox Is Nothing Or lpStrText Is Nothing) = False Then

                ' Empty runs are skipped, so no zero-length selection is styled.
                If lpStrText.Length > 0 Then

                    ' The length before the append is where the new run starts: if the box holds
                    ' "a " (2 characters), appending "b" selects start 2, length 1.
                    intPrevTextLen = lpCtrlRichTextBox.TextLength
                    lpCtrlRichTextBox.AppendText(lpStrText)
                    lpCtrlRichTextBox.SelectionStart = intPrevTextLen
                    lpCtrlRichTextBox.SelectionLength = lpStrText.Length
                    lpCtrlRichTextBox.SelectionAlignment = System.Windows.Forms.HorizontalAlignment.Center
                    ' Each run gets its own 11.25 pt generic sans-serif font in the requested
                    ' style, and the run is centred.
                    lpCtrlRichTextBox.SelectionFont = New Font(FontFamily.GenericSansSerif, 11.25!, intFontStyle)

                End If

            End If

        Catch exThreadAbortEx As Threading.ThreadAbortException

            Throw exThreadAbortEx

        Catch exException As Exception

            Console.WriteLine(exException.ToString())

        End Try

    End Sub

    ''' <summary>
    ''' Writes the player's current position into the field chosen by intCntEditField: the
    ''' current-time box alone, or the editor's row's start or end time.
    ''' </summary>
    Private Sub UpdateSelectedTime()

        Dim blIsPlayer As Boolean = False
        Dim blOriginalSuspendDataGridUpdateStatus As Boolean = blSuspendDataGridUpdate
        Dim lpCurrentCurrencyManager As CurrencyManager = Nothing
        Dim lpSubtitleItemRow As CvSubtitleSet.CvSubtitleItemRow = Nothing

        Try

            ' Grid updates are held off while times are written; the Finally restores the caller's
            ' value.
            blSuspendDataGridUpdate = True

            If cntPlayer IsNot Nothing Then

                ' Playback is paused so the position read below does not move, and blIsPlayer
                ' records that this method must resume it.
                If cntPlayer.State = CvPlayer.PlayerState.Playing Then
                    cntPlayer.Pause()
                    blIsPlayer = True
                End If

                lpCurrentCurrencyManager = Me.BindingContext(dsSubtitle, dsSubtitle.CvSubtitleItem.TableName)

                Select Case intCntEditField

                    Case EditField.Unknown

                        '' do nothing

                    Case EditField.CurrentTime

                        ' CurrentTime only fills the edit box; no data row changes.
                        txtCurrentTimeEdit.TimeTicks = cntPlayer.CurrentPositionIn100NanoSec

                    Case EditField.StartTime

                        '' update subtitle itme data set
                        If (txtSubtitleText.Tag Is Nothing = False AndAlso TypeOf txtSubtitleText.Tag Is CvSubtitleSet.CvSubtitleItemRow) = False Then
                            Exit Select
                        End If

                        lpSubtitleItemRow = CType(txtSubtitleText.Tag, CvSubtitleSet.CvSubtitleItemRow)

                        ' A deleted row's fields cannot be written, so it is skipped.
                        If lpSubtitleItemRow.RowState = DataRowState.Deleted Then
                            Exit Select
                        End If

                        lpSubtitleItemRow.StartTime = cntPlayer.CurrentPositionIn100NanoSec
                        ' AcceptChanges commits the new time, so the row's RowState goes back to
                        ' Unchanged.
                        lpSubtitleItemRow.AcceptChanges()

                        '' update UI
                        txtStartTimeEdit.TimeTicks = cntPlayer.CurrentPositionIn100NanoSec
                        txtCurrentTimeEdit.TimeTicks = cntPlayer.CurrentPositionIn100NanoSec

                        UpdateTrackBarValue()


                    Case EditField.EndTime

                        ' EndTime writes the same position into the row's end time and the
                        ' end-time edit box.
                        If (txtSubtitleText.Tag Is Nothing = False AndAlso TypeOf txtSubtitleText.Tag Is CvSubtitleSet.CvSubtitleItemRow) = True Then

                            lpSubtitleItemRow = CType(txtSubtitleText.Tag, CvSubtitleSet.CvSubtitleItemRow)

                            lpSubtitleItemRow.EndTime = cntPlayer.CurrentPositionIn100NanoSec
                            lpSubtitleItemRow.AcceptChanges()

                            ' update UI
                            txtCurrentTimeEdit.TimeTicks = cntPlayer.CurrentPositionIn100NanoSec
                            txtEndTimeEdit.TimeTicks = cntPlayer.CurrentPositionIn100NanoSec

                            UpdateTrackBarValue()

                        End If

                End Select

            End If

        Catch exThreadAbortEx As Threading.ThreadAbortException

            Throw exThreadAbortEx

        Catch exException As Exception

            CvLog.RecordMessage(exException, _
                "Error occurred while updating selected time.", _
                "{6659A17B-F9AE-487c-B566-7B9D4FD9B445}")

        Finally

            '' must do this
            blSuspendDataGridUpdate = blOriginalSuspendDataGridUpdateStatus

            ' Playback resumes only when this method paused it.
            If cntPlayer IsNot Nothing And blIsPlayer Then
                cntPlayer.Play()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Update UI to show the current selection that is in play mode
    ''' </summary>
    Private Sub UpdateCurrentSelection()

        ' Loads the bound list's current row into the time labels, the editor text and its Tag,
        ' then selects that row in the grid.
        Dim lpCurrencyManager As CurrencyManager = Nothing
        Dim lpSubtitleItemRow As CvSubtitleSet.CvSubtitleItemRow = Nothing

        Try

            lpCurrencyManager = Me.BindingContext(dsSubtitle, dsSubtitle.CvSubtitleItem.TableName)

            ' Position is -1 for an empty list. The row is taken from the bound list's current
            ' item, so it names the grid's row whatever the list order.
            If lpCurrencyManager.Position >= 0 And lpCurrencyManager.Position < lpCurrencyManager.Count Then

                lpSubtitleItemRow = CType(CType(lpCurrencyManager.Current, DataRowView).Row, CvSubtitleSet.CvSubtitleItemRow)

                'update selected time info be current
                UpdateControlText(lblStartTime, lpSubtitleItemRow.StartTimeString)
                UpdateControlText(lblEndTime, lpSubtitleItemRow.EndTimeString)

                'update edit box info be current
                UpdateControlText(txtSubtitleText, lpSubtitleItemRow.Content)

                ''Set focus to EndOfTextEnd for fast editing/revision
                If txtSubtitleText.InvokeRequired = False Then

                    txtSubtitleText.SelectionStart = txtSubtitleText.TextLength

                End If

                txtSubtitleText.Tag = lpSubtitleItemRow


                ' The currency manager's position is passed as the grid row index.
                SelectDataGridViewRecord(Me, lpCurrencyManager.Position)

            End If

        Catch exThreadAbortEx As Threading.ThreadAbortException

            Throw exThreadAbortEx

        Catch exException As Exception

            CvLog.RecordMessage(exException, _
                "Error occurred while updating current selection.", _
                "{CE3A0ED5-63C6-4dcc-A8B1-BAF2BD1DC2E5}")

        End Try

    End Sub

    ''' <summary>
    ''' Update selected start time, end time and subtitle text in the editor.
    ''' </summary>
    Private Sub UpdateEditorText()

        Try

            '' important: do not update again later from other member functions
            If blSuspendUiUpdate Then
                Exit Sub
            End If

            If Me.InvokeRequired = True Then

                Me.BeginInvoke(New ProcedureDelegate(AddressOf UpdateEditorText))

            Else

                ' The mutex serializes this refresh with the grid sync; the Finally below always
                ' releases it.
                If mutMainProcess.WaitOne() = False Then
                    Exit Sub
                End If

                Dim blOriginalSuspendUiUpdateStatus As Boolean = blSuspendUiUpdate
                Dim lpCurrentCurrencyManager As CurrencyManager = Nothing
                Dim lpSubtitleItemRow As CvSubtitleSet.CvSubtitleItemRow = Nothing

                Try

                    ' Raising the flag makes the grid sync return early while the editor controls
                    ' change.
                    blSuspendUiUpdate = True

                    lpCurrentCurrencyManager = Me.BindingContext(dsSubtitle, dsSubtitle.CvSubtitleItem.TableName)

                    If lpCurrentCurrencyManager.Position >= 0 And lpCurrentCurrencyManager.Position < lpCurrentCurrencyManager.Count Then

                        lpSubtitleItemRow = CType(CType(lpCurrentCurrencyManager.Current, DataRowView).Row, CvSubtitleSet.CvSubtitleItemRow)

                        ' A deleted row's fields cannot be read, so the editor keeps what it
                        ' shows.
                        If lpSubtitleItemRow.RowState = DataRowState.Deleted Then
                            'do not update the UI if the record has been deleted already
                            Exit Try
                        End If

                        lblStartTime.Text = lpSubtitleItemRow.StartTimeString
                        lblEndTime.Text = lpSubtitleItemRow.EndTimeString

                        ' The time edit boxes get the raw tick values, while the labels above get
                        ' the formatted strings.
                        txtStartTimeEdit.TimeTicks = lpSubtitleItemRow.StartTime
                        txtEndTimeEdit.TimeTicks = lpSubtitleItemRow.EndTime

                        txtSubtitleText.Text = lpSubtitleItemRow.Content
                        ' The Tag links the editor to this row; UpdateSelectedTime writes times
                        ' into it, and the grid sync compares against it.
                        txtSubtitleText.Tag = lpSubtitleItemRow

                        ''Set focus to EndOfTextEnd for fast editing/revision
                        txtSubtitleText.SelectionStart = txtSubtitleText.TextLength

                    End If

                Catch exThreadAbortEx As Threading.ThreadAbortException

                    Throw exThreadAbortEx

                Catch exException As Exception

                    CvLog.RecordMessage(exException, _
                        "Error occurred while updating editor text.", _
                        "{FB3303C3-D3EE-4a85-8E4B-922D11623F3F}")

                Finally

                    blSuspendUiUpdate = blOriginalSuspendUiUpdateStatus
                    mutMainProcess.ReleaseMutex()

                End Try

            End If

        Catch exThreadAbortEx As Threading.ThreadAbortException

            Throw exThreadAbortEx

        Catch exException As Exception

            CvLog.RecordMessage(exException, _
                "Error occurred while updating editor text.", _
                "{E6D81140-03BC-4ed2-A125-86B8F36C3E22}")

        End Try

    End Sub

    ''' <summary>
    ''' Enables or disables the menus, playback, time panels and editor together.
    ''' </summary>
    Private Sub UpdateMainUiElements(ByVal blEnabled As Boolean)

        Try

            miFileOpenSubtitleFile.Enabled = blEnabled
            miFileSave.Enabled = blEnabled
            miFileSaveAs.Enabled = blEnabled
            miFileImport.Enabled = blEnabled
            ' With blAutoExportToLibrary set, the export item's visibility is left untouched.
            If blAutoExportToLibrary = False Then
                miFileExport.Visible = blEnabled
            End If

            miEdit.Enabled = blEnabled
            miOption.Enabled = blEnabled

            trkProgress.Enabled = blEnabled
            lblCurrentTime.Enabled = blEnabled

            btnPlayOrPause.Enabled = blEnabled
            btnStop.Enabled = blEnabled

            pnlStartTime.Enabled = blEnabled
            pnlEndTime.Enabled = blEnabled

            txtSubtitleText.Enabled = blEnabled

            btnSaveEdit.Enabled = blEnabled
            btnCancelEdit.Enabled = blEnabled

        Catch exThreadAbortEx As Threading.ThreadAbortException

            Throw exThreadAbortEx

        Catch exException As Exception

            CvLog.RecordMessage(exException, _
                "Error occurred while UpdateMainUiElements.", _
                "{3FDA047C-934E-49e8-BF03-98789D765256}")

        End Try

    End Sub

    Private Sub ClearEditorContent()

        Dim blOriginalSuspendUiUpdateStatus As Boolean = blSuspendUiUpdate

        Try

            ' The flag is raised so clearing the editor does not start a sync; the Finally
            ' restores the caller's value.
            blSuspendUiUpdate = True

            ' intNxtNewStartTime goes back to -1 along with the cleared editor.
            intNxtNewStartTime = -1

            'update selected time info be current
            lblStartTime.Text = String.Empty
            lblEndTime.Text = String.Empty

            'update edit box info be current
            txtSubtitleText.Text = String.Empty
            ' Clearing the Tag makes the next grid sync treat the editor as empty and reload it in
            ' Edit mode.
            txtSubtitleText.Tag = Nothing

            Me.HindEditingTextBox()

        Catch exThreadAbortEx As Threading.ThreadAbortException

            Throw exThreadAbortEx

        Catch exException As Exception

            CvLog.RecordMessage(exException, _
                "Error occurred while clearing editor text.", _
                "{6D8111EC-77B2-43cc-97D9-00B066A3593A}")

        Finally

            blSuspendUiUpdate = blOriginalSuspendUiUpdateStatus

        End Try

    End Sub

    ''' <summary>
    ''' Selects the grid row at the given index and moves the bound list's position to it.
    ''' </summary>
    Private Sub SelectDataGridViewRecord(ByVal sender As Object, ByVal value As Object)

        Try

            If Me.InvokeRequired = True Then

                Dim lpArguments() As Object = {sender, value}

                Me.BeginInvoke(New ProcedureWithParaDelegate(AddressOf SelectDataGridViewRecord), lpArguments)

            Else

                Dim index As Integer = 0

                If Not blSuspendDataGridUpdate Then

                    ' Any numeric value, such as "3", is accepted and converted to Integer; an
                    ' out-of-range index is ignored.
                    If IsNumeric(value) Then

                        index = CType(value, Integer)

                        If index >= 0 And index < dgvSubtitleItem.Rows.Count Then

                            Try

                                ' A row that is already the only selected row is left alone, which
                                ' avoids a needless selection change on each tick.
                                If dgvSubtitleItem.Rows(index).Selected = False Or dgvSubtitleItem.SelectedRows.Count > 1 Then

                                    ' The flag keeps the position and selection changes below from
                                    ' calling back into the grid sync.
                                    blSuspendDataGridUpdate = True

                                    ' The bound position moves first, then the grid selection is
                                    ' reset to exactly this row.
                                    Me.BindingContext(dsSubtitle, dsSubtitle.CvSubtitleItem.TableName).Position = index

                                    dgvSubtitleItem.ClearSelection()
                                    dgvSubtitleItem.Rows(index).Selected = True

                                End If

                            Catch exThreadAbortEx As Threading.ThreadAbortException

                                Throw exThreadAbortEx

                            Catch exException As Exception

                                CvLog.RecordMessage(exException, _
                                    "Error occurred while selecting row." & vbCrLf & _
                                    "Row Number: " & index, _
                                    "{627E1C33-FD5D-455b-AB82-8E4D391556DF}")

                            Finally

                                ' Resetting the flag to False restores its value on entry, because
                                ' this branch runs only when the flag was False.
                                blSuspendDataGridUpdate = False

                            End Try

                        End If

                    End If

                End If

            End If

        Catch exThreadAbortEx As Threading.ThreadAbortException

            Throw exThreadAbortEx

        Catch exException As Exception

            CvLog.RecordMessage(exException, _
                "Error occurred while selecting data grid view record.", _
                "{A33B4E2E-CB7B-4091-9139-689D57B47AB4}")

        End Try

    End Sub

#End Region


End Class
