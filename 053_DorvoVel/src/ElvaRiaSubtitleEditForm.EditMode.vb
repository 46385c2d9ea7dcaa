' Drives the subtitle editor's two modes. Add builds a new item from the player position; Edit
' changes the start or end time of the row held in txtSubtitleText.Tag. Navigation, lookup and
' insertion go through the form's CurrencyManager over dsSubtitle.CvSubtitleItem, whose Position
' is the selected row. The methods share CurrentEditMode, intCntEditField, intNxtNewStartTime and
' the blSuspendUiUpdate/blSuspendDataGridUpdate flags, and mutMainProcess serialises the dataset
' changes. Methods that touch controls re-post themselves to the UI thread with BeginInvoke, and
' failures are logged through CvLog rather than raised.
Option Explicit On
Option Strict On

Imports System.Threading
Imports System.IO
Imports System.Security.Permissions
Imports System.Windows.Forms
Imports ElvaRia.CvControls

Partial Class ElvaRiaSubtitleEditForm
    Inherits System.Windows.Forms.Form

    #Region "Private Properties"

    #End Region

    #Region "Private Methods"
    ''' <summary>
    ''' Bind with splash screen
    ''' </summary>
    Private Sub BindWithSplashScreen()
        Try
            ' With no splash screen there is nothing to bind; only a frmSplash instance is asked
            ' to hook this form's events, and any other splash type is left alone.
            If My.Application.SplashScreen Is Nothing Then Exit Sub
            If TypeOf My.Application.SplashScreen Is frmSplash Then
                CType(My.Application.SplashScreen, frmSplash).BindMainFormEvents(Me)
            End If
        Catch threadEx As ThreadAbortException
            ' Thread aborts are rethrown rather than logged, here and in every method below, so
            ' only ordinary failures reach CvLog and the abort keeps unwinding the thread.
            Throw threadEx
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while binding form to splash screen.", "{AC2E5F0E-E1B1-4ae3-AC99-AC96567E4882}")
        End Try
    End Sub

    ''' <summary>
    ''' Hides all three time editors, resets both labels to "[Edit]" and sets intCntEditField to
    ''' Unknown. Called from a worker thread it only posts itself with BeginInvoke and returns, so
    ''' the reset happens later, not before the caller's next line runs.
    ''' </summary>
    Private Sub HindEditingTextBox()
        Try
            If InvokeRequired Then
                BeginInvoke(New ProcedureDelegate(AddressOf HindEditingTextBox))
            Else
                txtCurrentTimeEdit.Visible = False
                txtStartTimeEdit.Visible = False
                txtEndTimeEdit.Visible = False
                lblGrbStartTimeEdit.Text = "[Edit]"
                lblGrbEndTimeEdit.Text = "[Edit]"
                intCntEditField = EditField.Unknown
            End If
        Catch threadEx As ThreadAbortException
            Throw threadEx
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while hinding editing text box.", "{1B5F738E-BD60-4c22-B572-9A49F67F4C05}")
        End Try
    End Sub

    Private Sub ShowEditStartTimeControls()
        ' -1 means no start time was found. It stays -1 when the Tag holds no subtitle row or the
        ' row is deleted, and then no editor is shown.
        Dim longNewStartTime As Long = -1
        Dim drCntSelectedItem As CvSubtitleSet.CvSubtitleItemRow = Nothing

        Try
            If Not cntPlayer Is Nothing Then
                If CurrentEditMode = EditMode.Edit Then
                    StopPlayingSelectedSection()
                    If cntPlayer.State = DorvoVel.PlayerControl.CvPlayer.PlayerState.Playing Then
                        cntPlayer.Pause()
                    End If
                    ' Hiding every editor first means only the start editor is visible afterwards;
                    ' this call also resets the labels, which is why SwitchTimeEdit sets "[Save]"
                    ' after calling this method.
                    HindEditingTextBox()
                    If Not txtSubtitleText.Tag Is Nothing AndAlso TypeOf txtSubtitleText.Tag Is CvSubtitleSet.CvSubtitleItemRow Then
                        drCntSelectedItem = DirectCast(txtSubtitleText.Tag, CvSubtitleSet.CvSubtitleItemRow)

                        ' Reading a column of a deleted DataRow throws
                        ' DeletedRowInaccessibleException, so the row state is checked before
                        ' StartTime is read.
                        If drCntSelectedItem.RowState <> DataRowState.Deleted Then
                            'Get the selected start time
                            longNewStartTime = drCntSelectedItem.StartTime
                        End If
                    End If

                    If longNewStartTime >= 0 Then
                        txtStartTimeEdit.TimeTicks = longNewStartTime
                        txtStartTimeEdit.Visible = True
                        txtStartTimeEdit.BringToFront()
                        intCntEditField = EditField.StartTime
                        ' Seeking to the edited time shows that frame; a start of 12,000,000 ticks
                        ' of 100 ns moves playback to 1.2 seconds.
                        cntPlayer.CurrentPositionIn100NanoSec = longNewStartTime
                    End If

                ElseIf CurrentEditMode = EditMode.Add Then
                    If cntPlayer.State = DorvoVel.PlayerControl.CvPlayer.PlayerState.Playing Then
                        cntPlayer.Pause()
                    End If
                    HindEditingTextBox()
                    ' In Add mode no row exists yet, so the start comes from intNxtNewStartTime,
                    ' which InitiateNewSubtitleItem sets. A negative value (nothing initiated, or
                    ' a failed position read) leaves the editor hidden.
                    If intNxtNewStartTime >= 0 Then
                        cntPlayer.CurrentPositionIn100NanoSec = intNxtNewStartTime
                        txtStartTimeEdit.TimeTicks = intNxtNewStartTime
                        txtStartTimeEdit.Visible = True
                        txtStartTimeEdit.BringToFront()
                        intCntEditField = EditField.StartTime
                    End If
                End If
            End If
        Catch threadEx As ThreadAbortException
            Throw threadEx
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while showing edit start time controls.", "{AD374709-6BCB-466a-AD05-9539A5CE0D4B}")
        End Try
    End Sub

    ''' <summary>
    ''' Matches the start-time method for the end time: stop section playback, pause, hide editors,
    ''' read EndTime from the Tag row unless it is deleted, then show the end editor and seek the
    ''' player to that time.
    ''' </summary>
    Private Sub ShowEditEndTimeControls()
        Dim longNewEndTime As Long = -1
        Dim drCntSelectedItem As CvSubtitleSet.CvSubtitleItemRow = Nothing

        Try
            If Not cntPlayer Is Nothing Then
                If CurrentEditMode = EditMode.Edit Then
                    StopPlayingSelectedSection()
                    If cntPlayer.State = DorvoVel.PlayerControl.CvPlayer.PlayerState.Playing Then
                        cntPlayer.Pause()
                    End If
                    HindEditingTextBox()
                    If Not txtSubtitleText.Tag Is Nothing AndAlso TypeOf txtSubtitleText.Tag Is CvSubtitleSet.CvSubtitleItemRow Then
                        drCntSelectedItem = DirectCast(txtSubtitleText.Tag, CvSubtitleSet.CvSubtitleItemRow)

                        If Not drCntSelectedItem.RowState = DataRowState.Deleted Then
                            'Get the selected end time
                            longNewEndTime = drCntSelectedItem.EndTime
                        End If
                    End If

                    If longNewEndTime >= 0 Then
                        txtEndTimeEdit.TimeTicks = longNewEndTime
                        txtEndTimeEdit.Visible = True
                        txtEndTimeEdit.BringToFront()
                        intCntEditField = EditField.EndTime
                        cntPlayer.CurrentPositionIn100NanoSec = longNewEndTime
                    End If

                ElseIf CurrentEditMode = EditMode.Add Then

                End If
            End If
        Catch threadEx As ThreadAbortException
            Throw threadEx
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while show edit end time controls.", "{EDE7D24C-D253-4343-9F6E-AB5D9A67C439}")
        End Try
    End Sub

    Private Sub UpdateEditModeUi()
        Try
            If InvokeRequired Then
                BeginInvoke(New ProcedureDelegate(AddressOf UpdateEditModeUi))
            Else
                ' Add mode gets a 3D border, an "&Add" button, disabled time labels and image 0,
                ' and clears the editor so the new item starts empty. Edit mode keeps the content
                ' and enables the labels so their times can be edited.
                If CurrentEditMode = EditMode.Add Then
                    txtSubtitleText.BorderStyle = BorderStyle.Fixed3D
                    btnSaveEdit.Text = "&Add"
                    lblGrbStartTimeEdit.Enabled = False
                    lblGrbEndTimeEdit.Enabled = False
                    ptbEditMode.Image = imgEditMode.Images(0)
                    ClearEditorContent()
                ElseIf CurrentEditMode = EditMode.Edit Then
                    txtSubtitleText.BorderStyle = BorderStyle.FixedSingle
                    btnSaveEdit.Text = "&Update"
                    lblGrbStartTimeEdit.Enabled = True
                    lblGrbEndTimeEdit.Enabled = True
                    ptbEditMode.Image = imgEditMode.Images(1)
                End If
                ' The undo indicator is hidden on every mode switch, whichever mode is chosen.
                lblUndoChanged.Visible = False
            End If
        Catch threadEx As ThreadAbortException
            Throw threadEx
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while updating edit mode UI.", "{FC7AFDB3-3DF8-4795-8E8F-CC5DBEFE5449}")
        End Try
    End Sub

    Private Sub UpdateVideoDetails()
        Dim strTitle As String = String.Empty
        Dim arrlstVideoTitle As List(Of String) = Nothing

        Try
            ' The title is built on the application title. For a library or CLK record with titles
            ' {"Cat","Movie","Ch2"} it becomes "<title> - Movie - Ch2"; records from other sources
            ' append the subtitle file path instead.
            strTitle = My.Application.Info.Title
            If Not ctrlFile Is Nothing Then
                arrlstVideoTitle = ctrlFile.GetRecordTitle
                If ctrlFile.RecordFromLibrary = True Or ctrlFile.IsRecordFromCLK = True Then
                    'record is from library
                    'OR
                    'record is from CLK package

                    If arrlstVideoTitle.Count >= 3 Then
                        strTitle &= " - " & arrlstVideoTitle(1) & " - " & arrlstVideoTitle(2)
                    End If
                Else
                    'record is from other source
                    If Not ctrlFile.SourceSubtitleFilePath.Length = 0 Then
                        ' GetFullPath resolves a relative path against the current directory, so
                        ' the title always shows an absolute path.
                        strTitle &= " - " & Path.GetFullPath(ctrlFile.SourceSubtitleFilePath)
                    End If
                End If
            End If

            Me.Text = strTitle

            ' The details panel is filled whenever at least three title entries exist, whatever
            ' the record's source.
            If Not arrlstVideoTitle Is Nothing AndAlso arrlstVideoTitle.Count >= 3 Then
                pnlVideoDetails.VideoCategory = arrlstVideoTitle(0)
                pnlVideoDetails.VideoName = arrlstVideoTitle(1)
                pnlVideoDetails.VideoChapter = arrlstVideoTitle(2)
            End If
        Catch threadEx As ThreadAbortException
            Throw threadEx
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while setting up form title.", "{2452ED1E-81B8-4024-AC50-6E725A2614B8}")
            ' On failure the title falls back to the bare application title so no half-built
            ' string is left.
            Me.Text = My.Application.Info.Title
        End Try
    End Sub

    ''' <summary>
    ''' Moves the bound selection one row down and returns the position it aimed at. It returns that
    ''' position even when no move happened, and -1 on error.
    ''' </summary>
    Private Function SelectNextRecord() As Integer
        Dim blOriSuspendState As Boolean
        Dim intNextPostion As Integer = 0
        Dim cmCntMngr As CurrencyManager = Nothing

        Try
            'Backup original UI suspend state
            blOriSuspendState = blSuspendUiUpdate

            cmCntMngr = DirectCast(Me.BindingContext(dsSubtitle, dsSubtitle.CvSubtitleItem.TableName), CurrencyManager)
            intNextPostion = cmCntMngr.Position + 1

            ' An empty table has Position -1, so 0 is returned and nothing moves.
            If dsSubtitle.CvSubtitleItem.Rows.Count = 0 Then Return intNextPostion

            ' With 5 rows and Position 3 the selection moves to 4. At Position 4, 5 is not below
            ' 5, so nothing moves and 5 is returned.
            If cmCntMngr.Position + 1 < (dsSubtitle.CvSubtitleItem.Rows.Count) Then
                blSuspendUiUpdate = True
                cmCntMngr.Position = intNextPostion
                UpdateCurrentSelection()
            End If

            Return intNextPostion
        Catch threadEx As ThreadAbortException
            Throw threadEx
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while selecting the next record.", "{0F207422-716C-4c35-8C6F-A62F92BA8705}")
            Return -1
        Finally
            'Restore UI update state
            blSuspendUiUpdate = blOriSuspendState
        End Try
    End Function

    ''' <summary>
    ''' Flags the movie as needing an update when the file controller or player is missing, the
    ''' video path is empty, or the video file is not on disk.
    ''' </summary>
    Private Sub UpdateMovieDetails()
        Dim blCntNeedUpdateMovie As Boolean = False

        Try
            If ctrlFile Is Nothing Or cntPlayer Is Nothing Then
                blCntNeedUpdateMovie = True
            ElseIf ctrlFile.SourceVideoPath.Length = 0 Then
                blCntNeedUpdateMovie = True
            ElseIf Not System.IO.File.Exists(ctrlFile.SourceVideoPath) Then
                blCntNeedUpdateMovie = True
            Else
                'Do nothing
            End If
        Catch threadEx As ThreadAbortException
            Throw threadEx
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while updating movie details.", "{8CEA22A8-9741-4797-9D73-4AA38D23CA4A}")
        End Try
    End Sub

    ''' <summary>
    ''' StartTime and EndTime open the matching editor, and CurrentTime leaves everything as is. Any
    ''' other value closes the editors through HindEditingTextBox.
    ''' </summary>
    Private Sub SwitchTimeEdit(ByVal intNewEditField As EditField)
        Try
            If intNewEditField = EditField.StartTime Then
                ShowEditStartTimeControls()
                ' The label is set after the editor is shown because showing it first resets both
                ' labels to "[Edit]".
                UpdateControlText(lblGrbStartTimeEdit, "[Save]")
            ElseIf intNewEditField = EditField.EndTime Then
                ShowEditEndTimeControls()
                UpdateControlText(lblGrbEndTimeEdit, "[Save]")
            ElseIf intNewEditField = EditField.CurrentTime Then
                'Do nothing if to eidit current time
            Else
                'Update UI and save the data
                HindEditingTextBox()
                If intCntEditField = EditField.StartTime Then
                    UpdateControlText(lblGrbStartTimeEdit, "[Save]")
                ElseIf intCntEditField = EditField.EndTime Then
                    UpdateControlText(lblGrbEndTimeEdit, "[Save]")
                End If
            End If
        Catch threadEx As ThreadAbortException
            Throw threadEx
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while switching time edit.", "{9944E4EC-118E-4b78-BB5F-5B71E5050051}")
        End Try
    End Sub

    ''' <summary>
    ''' Switches to Add mode only when not already in it, the player is playing, and playback has
    ''' reached the selected row's start. It returns True only when it switched, and False in every
    ''' other case, including errors.
    ''' </summary>
    Private Function SwitchToAddMode() As Boolean
        'This function will check whether the subtitle editor need to swith to add mode.
        Dim cntCurrencyMngrSubtitleItem As CurrencyManager = Nothing
        Dim drCntSubtitleItem As CvSubtitleSet.CvSubtitleItemRow = Nothing

        Try
            If CurrentEditMode <> EditMode.Add Then
                If Not cntPlayer Is Nothing Then
                    'The player is available
                    If cntPlayer.State = DorvoVel.PlayerControl.CvPlayer.PlayerState.Playing Then
                        'The player is playing now
                        cntCurrencyMngrSubtitleItem = CType(Me.BindingContext(dsSubtitle, dsSubtitle.CvSubtitleItem.TableName), CurrencyManager)
                        'Check data source
                        If cntCurrencyMngrSubtitleItem.Position >= 0 And cntCurrencyMngrSubtitleItem.Position < dsSubtitle.CvSubtitleItem.Rows.Count Then
                            ' The bounds check keeps a Position of -1 (empty binding) or a stale
                            ' index past the end from indexing Rows.
                            drCntSubtitleItem = DirectCast(dsSubtitle.CvSubtitleItem.Rows(cntCurrencyMngrSubtitleItem.Position), CvSubtitleSet.CvSubtitleItemRow)
                            'Check player position
                            If cntPlayer.CurrentPositionIn100NanoSec >= drCntSubtitleItem.StartTime Then
                                ' For example, a selected row starting at 20,000,000 ticks with
                                ' the player at 25,000,000 switches the editor to Add.
                                CurrentEditMode = EditMode.Add
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        Catch threadEx As ThreadAbortException
            Throw threadEx
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while switch to add mode", "{D33D3DBB-EF4A-4b42-AB6A-7CA5BD65CDE8}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows the playback rate as a whole percentage in the speed box. It does nothing without a
    ''' player or while UI updates are suspended.
    ''' </summary>
    Private Sub UpdatePlaybackSpeedUi()
        Dim intSpeed As Integer = 0

        Try
            'Check object availability before processing
            If cntPlayer Is Nothing Or blSuspendUiUpdate Then Exit Sub

            If InvokeRequired Then
                BeginInvoke(New ProcedureDelegate(AddressOf UpdatePlaybackSpeedUi))
            Else
                Try
                    'Fix Bug 165 : Can't modify speed in file-opened
                    'New property due to new player control's implementation
                    intSpeed = CInt(cntPlayer.PlaybackControl.PlaySpeed.PlaybackRate * 100)

                    ' A rate of 1.25 becomes 125 and is shown as "125".
                    cmbPlaybackSpeed.Text = CStr(intSpeed)
                Catch ex As Exception
                    ' The inner rethrow hands any failure to the outer catch, which logs it.
                    Throw ex
                End Try
            End If
        Catch threadEx As ThreadAbortException
            Throw threadEx
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while updating speed display.", "{D59B10F2-A3AE-4117-BC4F-990B9A402B5C}")
        End Try
    End Sub

    ''' <summary>
    ''' Animates the status bar by adding one dot per call, using the label's Tag as the step
    ''' counter; errors are ignored because the indicator is cosmetic.
    ''' </summary>
    Private Sub SignalActivityIndicator()
        Dim intCurrentStep As Integer = 0

        Try
            ' On the first call the Tag is Nothing, which CInt turns into 0.
            intCurrentStep = CInt(lblStatusBarActivityIndicator.Tag)

            intCurrentStep += 1

            ' With a maximum of 3, calls one to three show ".", ".." and "...", and the fourth
            ' clears the text and resets the counter to 0.
            If intCurrentStep > MAX_ACTIVITY_INDICATOR_VALUE Then
                lblStatusBarActivityIndicator.Text = String.Empty
                intCurrentStep = 0
            Else
                lblStatusBarActivityIndicator.Text &= "."
            End If

            lblStatusBarActivityIndicator.Tag = intCurrentStep
        Catch ex As Exception
            'Ignore all error
        End Try
    End Sub

    ''' <summary>
    ''' Returns the player position shifted by the text control's input delay, in 100 ns ticks, and
    ''' -1 on error.
    ''' </summary>
    Private Function GetDelayedCurrentPosition() As Long
        Dim longCurrentPosition As Long = -1
        Try
            ' Each unit of delay is 10,000 ticks, or one millisecond. At 50,000,000 ticks with a
            ' delay of -300 the result is 47,000,000.
            longCurrentPosition = CType(cntPlayer.CurrentPositionIn100NanoSec + (10000 * Convert.ToDouble(ctrlText.InputDelay)), Long)
            ' A delay that would land before the video's seek start is dropped, and the undelayed
            ' position is used instead.
            If longCurrentPosition < ctrlFile.SourceVideoStartSeekingPostion Then
                longCurrentPosition = cntPlayer.CurrentPositionIn100NanoSec
            End If

            ' A negative result is raised to 0, so callers only see -1 on error.
            If longCurrentPosition < 0 Then
                longCurrentPosition = 0

            End If
            Return longCurrentPosition
        Catch threadEx As ThreadAbortException
            Throw threadEx
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while getting delayed current position.", "{D14A7283-9757-45eb-8CD6-D35B07F47F42}")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Searches outward from the selected row for the row whose start-to-end range holds the given
    ''' tick position. It returns that row's index, or -1 when the position falls between rows.
    ''' </summary>
    Private Function GetSubtitleItemIndexByPosition(ByVal intCntPosition As Long) As Integer
        Dim blFindMatchedItem As Boolean = False
        Dim blFindLaterItem As Boolean = False
        Dim blFindEalierItem As Boolean = False
        Dim intDataIndex As Integer = -1

        Try
            intDataIndex = DirectCast(Me.BindingContext(dsSubtitle, dsSubtitle.CvSubtitleItem.TableName), CurrencyManager).Position

            ' Rows {0:0-100, 1:200-300, 2:400-500} searched from index 2: for 250 the walk goes to
            ' row 1, which matches. For 150 it steps back to 0, then forward again.
            While intDataIndex >= 0 And intDataIndex < dsSubtitle.CvSubtitleItem.Rows.Count
                Dim drCntSubtitleItem As CvSubtitleSet.CvSubtitleItemRow = Nothing
                Try
                    drCntSubtitleItem = DirectCast(dsSubtitle.CvSubtitleItem.Rows(intDataIndex), CvSubtitleSet.CvSubtitleItemRow)


                    If drCntSubtitleItem.StartTime <= intCntPosition And drCntSubtitleItem.EndTime >= intCntPosition Then
                        blFindMatchedItem = True
                    ElseIf drCntSubtitleItem.StartTime > intCntPosition Then
                        blFindLaterItem = True
                        intDataIndex = intDataIndex - 1
                    ElseIf drCntSubtitleItem.EndTime < intCntPosition Then
                        blFindEalierItem = True
                        intDataIndex = intDataIndex + 1
                    End If

                    ' Having moved both earlier and later means the position lies in a gap between
                    ' rows, so -1 is returned instead of walking back and forth forever.
                    If blFindEalierItem And blFindLaterItem Then
                        intDataIndex = -1
                        Exit While
                    End If

                    If blFindMatchedItem Then Exit While
                Catch ex As DeletedRowInaccessibleException
                    ' AcceptChanges removes the deleted rows, so the next pass reads a live row at
                    ' the same index.
                    dsSubtitle.CvSubtitleItem.AcceptChanges()
                Catch ex As Exception
                    Throw ex
                End Try
            End While

            Return intDataIndex
        Catch threadEx As ThreadAbortException
            Throw threadEx
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while getting subtitle item index by time position.", "{9054DDAA-E4BE-4c8b-BD43-04CED9BEE728}")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Inserts an empty row that fills the gap before the selected row, and makes it the row being
    ''' edited.
    ''' </summary>
    Private Sub InsertNewSubtitleItem()
        Dim longStartTime As Long = 0
        Dim longEndTime As Long = 0
        Dim drCntNewItem As CvSubtitleSet.CvSubtitleItemRow = Nothing
        Dim cmCurrencyMngr As CurrencyManager = Nothing

        Try
            ' The mutex keeps dataset changes from overlapping with other holders of
            ' mutMainProcess; WaitOne without a timeout blocks until it is granted.
            If mutMainProcess.WaitOne Then
                Try
                    blSuspendDataGridUpdate = True
                    ' Leaving here still runs Finally, so the mutex is released and grid updates
                    ' resume.
                    If cntPlayer Is Nothing Then Exit Sub

                    cmCurrencyMngr = CType(Me.BindingContext(dsSubtitle, dsSubtitle.CvSubtitleItem.TableName), CurrencyManager)

                    If dsSubtitle.CvSubtitleItem.Rows.Count > 0 Then
                        Dim drCntSelectedSubtitleItem As CvSubtitleSet.CvSubtitleItemRow = _
                        CType(dsSubtitle.CvSubtitleItem.Rows(cmCurrencyMngr.Position), CvSubtitleSet.CvSubtitleItemRow)

                        ' With no row before the selected one, the gap starts at 0.
                        If cmCurrencyMngr.Position - 1 < 0 Then
                            longStartTime = 0
                        Else
                            Dim drCntSecondLastSubtitleItem As CvSubtitleSet.CvSubtitleItemRow = _
                            CType(dsSubtitle.CvSubtitleItem.Rows(cmCurrencyMngr.Position - 1), CvSubtitleSet.CvSubtitleItemRow)
                            longStartTime = drCntSecondLastSubtitleItem.EndTime
                        End If

                        ' If the previous row ends at 1,000,000 and the selected row starts at
                        ' 3,000,000, the new row spans 1,000,000 to 3,000,000. With an empty table
                        ' it spans 0 to the video duration.
                        longEndTime = drCntSelectedSubtitleItem.StartTime
                    Else
                        longStartTime = 0
                        longEndTime = cntPlayer.DurationIn100NanoSec
                    End If

                    drCntNewItem = dsSubtitle.CvSubtitleItem.NewCvSubtitleItemRow
                    drCntNewItem.StartTime = longStartTime
                    drCntNewItem.EndTime = longEndTime
                    ' Inserting at the current Position puts the new row before the selected row
                    ' and pushes that row down by one.
                    dsSubtitle.CvSubtitleItem.Rows.InsertAt(drCntNewItem, cmCurrencyMngr.Position)
                    ' AcceptChanges marks the inserted row as unchanged rather than added.
                    dsSubtitle.CvSubtitleItem.AcceptChanges()

                    lblStartTime.Text = drCntNewItem.StartTimeString
                    lblEndTime.Text = drCntNewItem.EndTimeString
                    txtSubtitleText.Tag = drCntNewItem

                Catch threadEx As ThreadAbortException
                    Throw threadEx
                Catch ex As Exception
                    CvLog.RecordMessage(ex, "Error occurred while inserting new subtitle item.", "{C92366FA-EA23-4f51-A3C5-681E5B833DE9}")
                Finally
                    blSuspendDataGridUpdate = False
                    mutMainProcess.ReleaseMutex()
                End Try
            End If
        Catch threadEx As ThreadAbortException
            Throw threadEx
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while inserting a new subtitle item in a selected area.", "{C60A27C0-A5FC-44f0-AF4E-C6F07A4FC56D}")
        End Try
    End Sub

    ''' <summary>
    ''' Starts a pending Add item at the delayed player position. It only records the start time; no
    ''' row is created yet.
    ''' </summary>
    Private Sub InitiateNewSubtitleItem()
        'Note: should be run in asynchronous mode
        If InvokeRequired Then
            ' Control access must happen on the UI thread, so the call is re-posted and this
            ' invocation ends.
            BeginInvoke(New ProcedureDelegate(AddressOf InitiateNewSubtitleItem))
            Exit Sub

        End If
        Try
            If cntPlayer Is Nothing Then Exit Sub
            If mutMainProcess.WaitOne Then
                Try
                    ' A -1 from a failed read is stored as well, which blocks the Add-mode start
                    ' editor and SaveCurrentNewSubtitleItem until a valid start is set.
                    intNxtNewStartTime = GetDelayedCurrentPosition()

                    If intNxtNewStartTime >= 0 Then
                        lblStartTime.Text = CvConverter.ConvertToTimeString(New TimeSpan(intNxtNewStartTime))
                        lblEndTime.Text = String.Empty
                        lblGrbStartTimeEdit.Enabled = True
                        ' Clearing the Tag detaches the previous row, so Edit-mode time editors
                        ' find no row to change.
                        txtSubtitleText.Tag = Nothing
                    End If

                Catch threadEx As ThreadAbortException
                    Throw threadEx
                Catch ex As Exception
                    CvLog.RecordMessage(ex, "Error occurred while initiating new subtitle item.", "{16229FF0-1A99-47f3-93A8-8C6F66067A65}")
                Finally
                    mutMainProcess.ReleaseMutex()
                End Try

            End If
        Catch threadEx As ThreadAbortException
            Throw threadEx
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while initiating new subtitle item.", "{9290ED1E-20EB-471d-A209-9A7D36BEEB4B}")
        End Try
    End Sub

    ''' <summary>
    ''' Saves the pending Add item and stays in Add mode. When auto-create is checked, it starts the
    ''' next item at once.
    ''' </summary>
    Private Sub SaveCurrentNewSubtitleItem()
        Dim blOriSuspendUiUpdateState As Boolean = blSuspendUiUpdate

        Try
            If CurrentEditMode = EditMode.Add And intNxtNewStartTime >= 0 Then
                SaveNewSubtitleItemIntoDataset()
                blSuspendUiUpdate = True
                CurrentEditMode = EditMode.Add
                If miOptionAutoCreateNew.Checked Then
                    ' Called off the UI thread, this only posts the work, so it runs after Finally
                    ' has restored the suspend flag.
                    InitiateNewSubtitleItem()
                End If
            End If
        Catch threadEx As ThreadAbortException
            Throw threadEx
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while saving current new subtitle item.", "{C90E3F7D-D0AB-4d4c-A8FE-303AC4524D14}")
        Finally
            ' The flag is restored even on error, so a failed save cannot leave UI updates
            ' suspended.
            blSuspendUiUpdate = blOriSuspendUiUpdateState
        End Try
    End Sub


    #End Region

End Class
