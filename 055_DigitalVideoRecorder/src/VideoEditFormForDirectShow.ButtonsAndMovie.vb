' Handles the form's buttons, text boxes and playback controls, and keeps the chapter list in step
' with the loaded video. Chapter boundaries live in chapterRefTimes as a sorted list of reference
' times, and each adjacent pair is one chapter, so n times give n-1 rows in
' ListViewChapterSplitTimes. Inserting or merging splits edits that list first and then redraws
' the rows from it. LoadMovie creates and opens the player, then OpenInputFile rebuilds the
' chapter view, and the position timers are enabled only after both succeed. Saving checks the
' metadata fields, packs the chapter data into pipe-separated strings on a queue item, picks an
' unused ".add" name, releases the player and closes the form.
Option Strict Off
Option Explicit On

Imports CaptureAndConvert
Imports CaptureAndConvert.ElvaRiaEditPlayer
Imports CaptureAndConvert.Utilities
Imports OBLETRA.Utility
Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.Components.MediaEditor.Srt

Partial Public Class VideoEditFormForDirectShow
    Inherits System.Windows.Forms.Form

    Private Sub ButtonInsertSplit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ButtonInsertSplit.Click
        InsertSplit()
    End Sub

    ''' <summary>
    ''' Merges the selected rows into one chapter by deleting the split times between them, so only
    ''' the outer two boundaries remain.
    ''' </summary>
    Private Sub ButtonDeleteSplit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ButtonDeleteSplit.Click

        ' Merging needs at least two rows, because one selected row has no inner boundary to
        ' remove.
        If ListViewChapterSplitTimes.SelectedItems.Count <= 1 Then
            MsgBox("Select 2 or more adjacent chapters to merge." & vbNewLine & vbNewLine & _
                   "HINT:  Click on the first chapter you want to merge," & vbNewLine & _
                   "            then hold SHIFT and click on the last chapter" & vbNewLine & _
                   "            you want to merge.", _
                   MsgBoxStyle.Information, _
                   "ElvaRia Video Editor")

            Exit Sub
        End If

        ' CheckSelectedChapters rejects a selection with gaps, such as rows 1, 2 and 4.
        If CheckSelectedChapters() = False Then
            MsgBox("Select 2 or more adjacent chapters to merge." & vbNewLine & vbNewLine & _
                   "HINT:  Click on the first chapter you want to merge," & vbNewLine & _
                   "            then hold SHIFT and click on the last chapter" & vbNewLine & _
                   "            you want to merge.", _
                   MsgBoxStyle.Information, _
                   "ElvaRia Video Editor")

            Exit Sub
        End If

        'Remove the splits (one by one) from the end (to avoid losing indexes)
        Dim startIndexForMerge As Integer = Me.ListViewChapterSplitTimes.SelectedIndices(Me.ListViewChapterSplitTimes.SelectedIndices.Count - 1)
        ' startIndexForMerge holds the last selected index and endIndexForMerge the first. The
        ' loop walks from the last one down, which keeps the lower indexes in chapterRefTimes
        ' valid while entries above them are removed.
        Dim endIndexForMerge As Integer = Me.ListViewChapterSplitTimes.SelectedIndices(0)
        Dim totalMergedChapters As Integer = startIndexForMerge - endIndexForMerge + 1

        ' Row k spans chapterRefTimes(k) to chapterRefTimes(k+1). For example, selecting rows 2 to
        ' 4 removes times 4 and then 3. That leaves time 2 as the start and the former time 5 as
        ' the end of a single chapter, and totalMergedChapters is 3.
        Do While (startIndexForMerge > endIndexForMerge)
            ' The list view rows are not changed inside this loop, so this Index equals
            ' startIndexForMerge.
            Dim realCurrentIndex As Integer = ListViewChapterSplitTimes.Items(startIndexForMerge).Index()

            'Remove from custom named chapter list
            If customNamedItems.Contains(chapterRefTimes.Item(realCurrentIndex)) Then
                ' customNamedItems is keyed by split time values, so the entry for a removed time
                ' is dropped along with it.
                customNamedItems.Remove(chapterRefTimes.Item(realCurrentIndex))
            End If

            'Remove the split
            chapterRefTimes.RemoveAt(realCurrentIndex)

            startIndexForMerge = startIndexForMerge - 1
        Loop

        ' The view is redrawn from the reduced chapterRefTimes, using the first merged row and the
        ' number of rows that were merged.
        DisplayChapterSplitsAfterMerge(endIndexForMerge, totalMergedChapters)
    End Sub

    ''' <summary>
    ''' After automatic splitting, focus moves to the save button as the next step.
    ''' </summary>
    Private Sub ButtonAutoSplit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ButtonAutoSplit.Click

        AutoInsertSplits()

        ButtonSaveChapters.Select()

    End Sub

    ''' <summary>
    ''' Validates title, rating, broadcast date, production year, path length and the chapter
    ''' selection, in that order. Any failure shows a message and returns before the player or the
    ''' timers are touched.
    ''' </summary>
    Private Sub ButtonSaveChapters_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ButtonSaveChapters.Click
        If Me.txtTitle.Text.Trim = "" Then
            MsgBox("Please enter a title for this video.", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
            Exit Sub
        End If

        If cmbRating.Enabled Then
            ' Index 0 of the rating combo counts as "no rating chosen". The check applies only
            ' while the combo is enabled.
            If cmbRating.SelectedIndex = 0 Then
                MsgBox("Please choose a rating.", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                Exit Sub
            End If
        End If

        Dim formattedDate As String = String.Empty
        'Date validation
        If Not String.IsNullOrEmpty(Me.txtBroadcastDate.Text) AndAlso String.Compare(Me.txtBroadcastDate.Text, DEFAULT_BROADCAST_DATE_MESSAGE, True) <> 0 Then
            ' MaxValue marks "not parsed". After a successful TryParse, dt holds the entered date,
            ' so the checks below apply to it.
            Dim dt As DateTime = DateTime.MaxValue
            If Not DateTime.TryParse(Me.txtBroadcastDate.Text, dt) Then
                MsgBox(String.Format("The broadcast date is not in a correct date format.{0}{0}Please specify a correct date from the dropdown calendar.", Environment.NewLine), MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                Exit Sub
            End If

            If dt <> DateTime.MaxValue Then
                ' The date is compared with the local current time, so any later date, even later
                ' today, is rejected.
                If dt > DateTime.Now Then
                    MsgBox(String.Format("The broadcast date cannot be a future date.{0}{0}Please specify a correct date from the dropdown calendar.", Environment.NewLine), MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                    Exit Sub
                End If
            End If

            If dt <> DateTime.MaxValue Then
                ' The trimmed text the user typed is stored as entered, not reformatted from dt.
                formattedDate = Me.txtBroadcastDate.Text.Trim()
            End If
        End If

        'Year validation
        If Not String.IsNullOrEmpty(Me.txtProductionYear.Text) Then
            ' The length check runs before the numeric check. For example, "99" fails here, and
            ' "abcd" passes this check but fails TryParse.
            If Me.txtProductionYear.Text.Trim().Length <> 4 Then
                MsgBox(String.Format("The production year has to be four digits long.{0}{0}Please specify a correct number for the year.", Environment.NewLine), MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                Exit Sub
            Else
                Dim year As Integer = 0
                If Not Integer.TryParse(Me.txtProductionYear.Text.Trim(), year) Then
                    MsgBox(String.Format("The production year is not in a correct numerical format.{0}{0}Please specify a correct number for the year.", Environment.NewLine), MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                    Exit Sub
                End If
            End If

        End If

        ' VideoTitle is assigned here, before the path and chapter checks, which can still return
        ' early.
        VideoTitle = Me.txtTitle.Text.Trim

        ' The target folder is built from the library data path, "Shared", the recorder folder
        ' path and the trimmed title.
        Dim queueFilePath As String = ElvaRia.IO.LongPath.Combine(_libraryDataPath, "Shared", ElvaRia.Components.CommonFolder.DVRFolder.Instance.Path, Me.txtTitle.Text.Trim())

        ' The combined length of folder, source file name and a margin of 40 must not exceed 260.
        ' For example, 200 + 25 + 40 = 265 is rejected.
        If (queueFilePath.Length + System.IO.Path.GetFileName(videofilename).Length + 40) > 260 Then
            MsgBox("The directory path for saving the converted video is too long." & vbNewLine & vbNewLine & _
                         "The target path: " & queueFilePath & vbNewLine & vbNewLine & "Please specify a shorter video title and try again.", MsgBoxStyle.Critical, "ElvaRia")
            Exit Sub
        End If

        ' The scan stops at the first checked row. An exception in this block is only logged, and
        ' saving then continues.
        Try
            'Check if selected any chapter
            Dim index As Integer = 0
            Dim isAnyChapterSelected As Boolean = False
            While index < Me.ListViewChapterSplitTimes.Items.Count
                If Me.ListViewChapterSplitTimes.Items(index).Checked Then
                    isAnyChapterSelected = True
                    Exit While
                End If
                index += 1
            End While

            If isAnyChapterSelected = False Then
                MsgBox("No video chapters are currently selected for importing into the ElvaRia Library.", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                Exit Sub
            End If
        Catch ex As Exception
            DVRUtility.Log(ex.ToString)
        End Try


        Cursor = Cursors.WaitCursor
        ' DoEvents lets the wait cursor appear before the slower steps below.
        Windows.Forms.Application.DoEvents()

        ' Both timers are stopped so that they do not poll the player while it is being stopped
        ' and disposed at the end of this method.
        updatePlayerPositionTimer.Enabled = False
        updateSliderPositionTimer.Enabled = False

        Dim formattedSplitpoints = ""
        Dim unformattedSplitPoints = ""
        Dim requiredChapters = ""

        Dim i As Integer = 0
        ' Builds two parallel strings from the split times. For example, {0, 500, 900} gives
        ' "1|2|3" and "0|500|900", numbering split times rather than chapters.
        Do While i < chapterRefTimes.Count
            formattedSplitpoints = formattedSplitpoints & CStr(i + 1) & "|"
            unformattedSplitPoints = unformattedSplitPoints & CStr(chapterRefTimes.Item(i)) & "|"

            i = i + 1
        Loop

        ' Removing the trailing "|" expects chapterRefTimes to hold at least one time. On an empty
        ' string, Remove would be called with index -1.
        formattedSplitpoints = formattedSplitpoints.Remove(formattedSplitpoints.Length - 1, 1)
        unformattedSplitPoints = unformattedSplitPoints.Remove(unformattedSplitPoints.Length - 1, 1)

        i = 0
        ' One flag per row, in row order, whether checked or not. For example, "1|0|1" means the
        ' middle chapter is skipped.
        Do While i < Me.ListViewChapterSplitTimes.Items.Count
            Dim isChecked As Integer = 0
            If Me.ListViewChapterSplitTimes.Items(i).Checked Then
                isChecked = 1
            End If
            requiredChapters = requiredChapters + CType(isChecked, String) + "|"
            i = i + 1
        Loop

        requiredChapters = requiredChapters.Remove(requiredChapters.Length - 1, 1)
        Dim addExtension As String = ".add"


        'figure out a filename that has not been used before
        Dim csc As New SimpleIntComparer
        Dim newFilename As String = System.IO.Path.GetFileNameWithoutExtension(videofilename)
        Dim defaultFolderFullPath As String = CaptureAndConvert.Utilities.DirectShowUtils.Instance().GetFullPathToDefaultCaptureFolder(ApplicationSource.DVR)

        ' The folder path is joined by plain concatenation here, so it is expected to end with a
        ' separator. If "name.add" is not taken, that name is used.
        If Not IO.File.Exists(defaultFolderFullPath & newFilename & addExtension) Then
            newFilename = defaultFolderFullPath & newFilename & addExtension
        Else
            ' Existing numbered copies are found with the pattern name(*.add. With none present,
            ' the first copy becomes name(1).add.
            Dim previousCaptureFiles() As String = System.IO.Directory.GetFiles(defaultFolderFullPath, newFilename & "(*" & addExtension)
            If previousCaptureFiles.Length = 0 Then
                newFilename = defaultFolderFullPath & newFilename & "(" & (1).ToString & ")" & addExtension
            Else
                System.Array.Sort(previousCaptureFiles, csc)
                ' After sorting with SimpleIntComparer, the last file is taken and the text
                ' between its last "(" and last ")" is read as its number.
                Dim previousCaptureFilename As String = previousCaptureFiles(previousCaptureFiles.Length - 1)
                Dim index1 As Integer = previousCaptureFilename.LastIndexOf("(")
                Dim index2 As Integer = previousCaptureFilename.LastIndexOf(")")
                previousCaptureFilename = previousCaptureFilename.Substring(index1 + 1, index2 - index1 - 1)
                ' Another video's name such as "News(Late)" matches too; its text counts as 0, as
                ' the comparer sorts it before every numbered name.
                Dim previousNumber As Integer
                Integer.TryParse(previousCaptureFilename, previousNumber)
                ' For example, if the last match is "show(3).add", the new name becomes
                ' "show(4).add".
                newFilename = defaultFolderFullPath & newFilename & "(" & (previousNumber + 1).ToString & ")" & addExtension
            End If
        End If

        ' Only the bare name is kept. It serves as the queue item ID and, with ".add" appended, as
        ' the output file name.
        newFilename = System.IO.Path.GetFileNameWithoutExtension(newFilename)

        Dim videoInfo As New System.IO.FileInfo(videofilename)
        Dim chapterNames = String.Empty

        ' chapterNames contains only the checked rows, joined by "|", unlike RequiredChapters,
        ' which has an entry for every row.
        For Each chapterItem As ListViewItem In ListViewChapterSplitTimes.Items
            If chapterItem.Checked Then
                If chapterNames <> String.Empty Then
                    chapterNames += "|"
                End If
                chapterNames += chapterItem.SubItems.Item(0).Text
            End If
        Next

        Dim newQueueItem As New XmlDVROptimise.QItem With {.ID = newFilename}

        ' For source type 0 only the file name is stored; for any other type, the full path is
        ' stored.
        newQueueItem.Filename = (If(Me.sourceType = 0, videoInfo.Name, videofilename))
        newQueueItem.Title = Me.txtTitle.Text.Trim
        newQueueItem.SplitPoints = formattedSplitpoints
        newQueueItem.SplitRefTimePoints = unformattedSplitPoints
        newQueueItem.RequiredChapters = requiredChapters
        newQueueItem.SourceType = Me.sourceType.ToString
        newQueueItem.ChapterNames = chapterNames

        newQueueItem.Description = txtDescription.Text.Trim
        newQueueItem.Series = txtSeries.Text.Trim
        ' SelectedItem is converted to a Rating, so the combo is expected to hold Rating objects.
        Dim rating As ElvaRia.Rating = cmbRating.SelectedItem
        newQueueItem.Rating = rating.ID.ToString()
        newQueueItem.Channel = txtChannel.Text.Trim
        newQueueItem.BroadcastDate = formattedDate
        newQueueItem.Year = txtProductionYear.Text.Trim
        newQueueItem.Creator = txtCreator.Text.Trim

        ' The queue item and the target .add path are stored in form fields. This method does not
        ' write the file itself.
        CVOptimiseQueue = newQueueItem

        OutputAddXMLFileIO = New System.IO.FileInfo(IO.Path.Combine(CaptureAndConvert.Utilities.DirectShowUtils.Instance().GetFullPathToDefaultCaptureFolder(ApplicationSource.DVR), newFilename & ".add"))

        ' The title is also updated on the tuner's action queue, which is looked up by the source
        ' file name.
        ActionQueue.Instance(TunerFriendlyID).UpdateVideoTitle(System.IO.Path.GetFileName(videofilename), txtTitle.Text.Trim)

        Cursor = Cursors.Default
        Windows.Forms.Application.DoEvents()

        ' A failure in Stop is logged, and Finally still disposes the player and clears the field.
        Try
            If Not player Is Nothing Then
                player.Stop()
            End If
        Catch ex As Exception
            DVRUtility.Log(ex.ToString())
        Finally
            If player IsNot Nothing Then
                player.Dispose()
                player = Nothing
            End If
        End Try

        ' The form is closed first, and its result is then set to OK.
        Close()
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Toggles between Play and Pause and updates the button caption to the next action. Any
    ''' exception, for example with no player loaded, is ignored.
    ''' </summary>
    Private Sub stateToggleButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles stateToggleButton.Click
        Try
            If Me.player.State = PlayerState.Playing Then
                Me.player.Pause()
                stateToggleButton.Text = "Play"
            Else
                Me.player.Play()
                stateToggleButton.Text = "Pause"
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' An empty box becomes "5". Numeric text is normalised through Convert.ToInt32, so "007"
    ''' becomes "7". Non-numeric text shows a message and resets to "5", and any other exception,
    ''' such as overflow, resets silently. The event is never cancelled.
    ''' </summary>
    Private Sub autoInsertMinutesTextBox_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles autoInsertMinutesTextBox.Validating
        Dim tbx As TextBox = CType(sender, TextBox)

        If tbx.Text.Equals(String.Empty) Then
            tbx.Text = "5" 'The default value of minutes
        End If

        Try
            tbx.Text = Convert.ToInt32(tbx.Text).ToString().PadLeft(1, "0"c)
        Catch formatException As FormatException
            MsgBox("Invalid numerical value detected.", MsgBoxStyle.Exclamation, "ElvaRia Video Editor")
            tbx.Text = "5" 'default
        Catch exception As Exception
            tbx.Text = "5" 'default
        End Try
    End Sub

    ''' <summary>
    ''' An empty box, "0" or "00" becomes "00". Other numbers lose their leading zeros, so "07"
    ''' becomes "7". Bad input resets to "00", and a message is shown only for a format error.
    ''' </summary>
    Private Sub autoInsertSecondsTextBox_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles autoInsertSecondsTextBox.Validating
        Dim tbx As TextBox = CType(sender, TextBox)
        If tbx.Text.Equals(String.Empty) Then
            tbx.Text = (0).ToString().PadLeft(2, "0"c)
            Exit Sub
        End If

        Try
            If tbx.Text.Equals("00") Or tbx.Text.Equals("0") Then
                tbx.Text = Convert.ToInt32(tbx.Text).ToString().PadLeft(2, "0"c)
            Else
                tbx.Text = Convert.ToInt32(tbx.Text).ToString().PadLeft(1, "0"c)
            End If
        Catch formatException As FormatException
            MsgBox("Invalid numerical value detected.", MsgBoxStyle.Exclamation, "ElvaRia Video Editor")
            tbx.Text = (0).ToString().PadLeft(2, "0"c)
        Catch exception As Exception
            tbx.Text = (0).ToString().PadLeft(2, "0"c)
        End Try
    End Sub

    ''' <summary>
    ''' Any conversion error, such as an empty hour box, is caught and logged, and the player
    ''' position then stays unchanged.
    ''' </summary>
    Private Sub skipToButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles skipToButton.Click
        Try
            'Convert skipToHourTextBox, skipToMinuteTextBox and skipToSecondTextBox to seconds 
            'then set currentpositionin100nanosec
            'then display in the top-left label.
            Dim seconds As Long = CType(Me.skipToHourTextBox.Text, Integer) * 3600 + CType(Me.skipToMinuteTextBox.Text, Integer) * 60 + CType(Me.skipToSecondTextBox.Text, Integer)
            Me.player.CurrentPositionIn100NanoSec = seconds * ONE_HUNDRED_NANO_SECS
            Dim str() As String = TimeNotationInArray(seconds)
            currentHourLabel.Text = str(0)
            currentMinuteLabel.Text = str(1)
            currentSecondLabel.Text = str(2)
        Catch ex As Exception
            Log(String.Format("An error occurred while attempting to seek video to the specified point. Details: {0}", ex.ToString))
        End Try

    End Sub

    Private Sub btnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' Moves forward by the number of seconds in moveNumericUpDown, clamped to the video duration.
    ''' An error also jumps to the end.
    ''' </summary>
    Private Sub skipForward5Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles skipForward5Button.Click
        Try
            If Me.player.DurationInRefTime < Me.player.CurrentPositionIn100NanoSec + Convert.ToInt64(moveNumericUpDown.Value * ONE_HUNDRED_NANO_SECS) Then
                Me.player.CurrentPositionIn100NanoSec = Me.player.DurationInRefTime
            Else
                Me.player.CurrentPositionIn100NanoSec += Convert.ToInt64(moveNumericUpDown.Value * ONE_HUNDRED_NANO_SECS)
            End If
        Catch ex As Exception
            Me.player.CurrentPositionIn100NanoSec = Me.player.DurationInRefTime
        End Try
    End Sub

    ''' <summary>
    ''' Moves back by the same step, clamped at zero. An error also jumps to the start.
    ''' </summary>
    Private Sub skipBack5Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles skipBack5Button.Click
        Try
            If Me.player.CurrentPositionIn100NanoSec - Convert.ToInt64(moveNumericUpDown.Value * ONE_HUNDRED_NANO_SECS) < 0 Then
                Me.player.CurrentPositionIn100NanoSec = 0
            Else
                Me.player.CurrentPositionIn100NanoSec -= Convert.ToInt64(moveNumericUpDown.Value * ONE_HUNDRED_NANO_SECS)
            End If
        Catch ex As Exception
            Me.player.CurrentPositionIn100NanoSec = 0
        End Try
    End Sub

    ''' <summary>
    ''' Loads a file through the open dialog, clears fileList, and focuses auto-split in advanced
    ''' mode or save otherwise.
    ''' </summary>
    Private Sub ButtonInput_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ButtonInput.Click
        LoadMovie()

        fileList = Nothing
        If advancedMode = True Then
            ButtonAutoSplit.Focus()
        Else
            ButtonSaveChapters.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Reads the duration into currentChapterEnd and rebuilds the chapter view. If any step throws,
    ''' the whole sequence runs again, and the method returns False once the attempt counter is
    ''' exhausted.
    ''' </summary>
    Private Function OpenInputFile() As Boolean
        Do
            Try
                currentChapterEnd = player.DurationInRefTime

                Windows.Forms.Application.DoEvents()
                ResetChapterTimesArray()
                RemoveSplitLabels()
                ListViewChapterSplitTimes.Items.Clear()
                EnableVideoEditButtons()
                DisplayChapterSplits()
                Return True
            Catch ex As Exception
                ' A failure is retried in this loop until findFileAttempt reaches
                ' 20000. The counter is a field and is not reset in this method.
                If (findFileAttempt < 20000) Then
                    findFileAttempt += 1
                Else
                    DisableVideoEditButtons()
                    Return False
                End If
            End Try
        Loop
    End Function

    Private Sub EnableVideoEditButtons()
        ButtonInsertSplit.Enabled = True
        ButtonAutoSplit.Enabled = True
        ButtonSaveChapters.Enabled = True
        ButtonDeleteSplit.Enabled = True

    End Sub

    Private Sub DisableVideoEditButtons()
        ButtonInsertSplit.Enabled = False
        ButtonAutoSplit.Enabled = False
        ButtonSaveChapters.Enabled = False
        ButtonDeleteSplit.Enabled = False
    End Sub

    ''' <summary>
    ''' Passing Nothing as the file name makes the other overload show the open dialog.
    ''' </summary>
    Public Overloads Function LoadMovie() As Boolean
        Return LoadMovie(Nothing, 0, Nothing)
    End Function

    ''' <summary>
    ''' Opens the file chosen by the caller or the dialog in a new player, then fills the chapter
    ''' view and totals. Returns False if the dialog is cancelled, the player fails to open, or
    ''' OpenInputFile gives up.
    ''' </summary>
    Public Overloads Function LoadMovie(ByVal filename As String, ByVal sourceType As Integer, ByVal datafilePath As String) As Boolean
        Dim opf As New OpenFileDialog

        If filename Is Nothing Then
            opf.Filter = "AVI Video Files|*.avi;"

            If opf.ShowDialog <> DialogResult.OK Then
                opf.Dispose()
                Me.Cursor = Cursors.Default
                Return False
            End If

            filename = opf.FileName
        End If
        opf.Dispose()

        TextBoxInput.Text = filename
        Me.sourceType = sourceType
        Me.datafilePath = datafilePath

        Dim errorMsgApp As String = "Windows Media Player"

        Try
            Dim ext As String = System.IO.Path.GetExtension(filename)

            'setup graph and run graph
            'don't use forced graph loading, because it will try to use FFMPEG demux.
            'the File Renderer is not able to process a MP4 video that is not "faststart ready"
            ' or it will see this as an indexing issue. FaststartConversion is not required in DVR

            CaptureAndConvert.Utilities.Logger.AddLogFile(DVRUtility.DVRLogger)

            ' A player that is already loaded is disposed after its timers are stopped, so that
            ' the timer ticks do not reach a disposed object.
            If player IsNot Nothing Then
                updatePlayerPositionTimer.Enabled = False
                updateSliderPositionTimer.Enabled = False
                player.Dispose()
                player = Nothing
            End If
            player = New CVEditPlayer(filename, False, ApplicationSource.DVR)

            Dim isMpegFile As Boolean = MpegHelper.IsMpegFile(filename)
            ' MPEG files get an index folder, which is the recorder's default capture folder.
            If isMpegFile Then
                player.IndexPath = CaptureAndConvert.Utilities.DirectShowUtils.Instance().GetFullPathToDefaultCaptureFolder(ApplicationSource.DVR)
            End If

            ' The video is rendered into PlayerPanel through its window handle.
            player.Owner = PlayerPanel.Handle.ToInt32
            PlayerPanel.Size = New System.Drawing.Size(424, 296)

            player.Open(filename)
            player.Play()

            videofilename = filename
        Catch ex As Exception
            If player IsNot Nothing Then
                player.Dispose()
                player = Nothing
            End If
            ' The error message names "audio" or "video" depending on whether the file holds audio
            ' data only.
            Dim mediaTypeStr As String = "video"
            If DirectShowUtils.Instance().ContainerHasAudioDataOnly(ApplicationSource.DVR, filename, AudioEncodingType.AudioNotSet) Then
                mediaTypeStr = "audio"
            End If

            MsgBox(String.Format("The specified file is not of a {0} format supported by {1}.{2}Please ensure that this {3} can be displayed using {4} and try again.", _
                                 mediaTypeStr, errorMsgApp, vbCrLf & vbCrLf, mediaTypeStr, errorMsgApp), _
                   MsgBoxStyle.Information, "ElvaRia Video Editor")

            Return False
        End Try


        ' The counter is reset here so that each load starts with the full retry budget of
        ' OpenInputFile.
        findFileAttempt = 0
        If OpenInputFile() Then
            ' The total length is shown as hours, minutes and seconds, each padded to two digits.
            Dim str() As String = TimeNotationInArray(player.Duration)
            totalHourLabel.Text = str(0)
            totalMinuteLabel.Text = str(1)
            totalSecondLabel.Text = str(2)
            UpdateMovieInfo()
            updatePlayerPositionTimer.Enabled = True
            updateSliderPositionTimer.Enabled = True
        Else
            MsgBox("The specified file is not a video file or the format is not supported", MsgBoxStyle.Information, "ElvaRia Video Editor")
            Return False
        End If

        ' Outside advanced mode, only saving stays available and the chapter list cannot be
        ' edited.
        If Me.advancedMode = False Then
            DisableVideoEditButtons()
            ButtonSaveChapters.Enabled = True

            ListViewChapterSplitTimes.Enabled = False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Finds the row whose time range contains reftime and highlights it.
    ''' </summary>
    Private Sub HighlightSelectedChapter(ByVal reftime As Long)
        Dim rowIndex As Integer = GetCurrentChapterAt(reftime)
        HighlightSelectedChapterByRowIndex(rowIndex)
    End Sub

    ''' <summary>
    ''' currentChapterStart and currentChapterEnd are updated even when the row is already
    ''' highlighted. Only the repaint is skipped in that case.
    ''' </summary>
    Private Sub HighlightSelectedChapterByRowIndex(ByVal rowIndex As Integer)
        If Me.ListViewChapterSplitTimes.Items.Count <= 0 Then
            Exit Sub
        End If

        currentChapterStart = GetChapterStart(rowIndex)
        currentChapterEnd = GetChapterEnd(rowIndex)

        Dim cc As System.Drawing.Color = Me.ListViewChapterSplitTimes.Items(rowIndex).BackColor

        If cc.Equals(System.Drawing.Color.Lavender) Then
            Exit Sub
        End If

        For Each item As ListViewItem In ListViewChapterSplitTimes.Items
            ' Color.Empty makes each row fall back to the list's default background, which clears
            ' the previous highlight.
            cc = Nothing
            item.BackColor = cc
        Next

        LabelCurrentChapNameValue.Text = ListViewChapterSplitTimes.Items(rowIndex).SubItems(0).Text

        ListViewChapterSplitTimes.Items(rowIndex).BackColor = System.Drawing.Color.Lavender
        ListViewChapterSplitTimes.Items(rowIndex).EnsureVisible()

        Refresh()
    End Sub

    ''' <summary>
    ''' Row index k starts at chapterRefTimes(k), so index must be below Count - 1.
    ''' </summary>
    Private Function GetChapterStart(ByVal index As Integer) As Long
        Return chapterRefTimes.Item(index)
    End Function

    ''' <summary>
    ''' Row index k ends at chapterRefTimes(k+1), which is the next row's start.
    ''' </summary>
    Private Function GetChapterEnd(ByVal index As Integer) As Long
        Return chapterRefTimes.Item(index + 1)
    End Function

    ''' <summary>
    ''' Adds a split at the current player position, keeping chapterRefTimes sorted. Playback
    ''' resumes only if it was playing before, because hasPaused is True only when the player was
    ''' not playing.
    ''' </summary>
    Private Sub InsertSplit()
        updatePlayerPositionTimer.Stop()
        updateSliderPositionTimer.Stop()
        If Not chapterRefTimes.Contains(player.CurrentPositionIn100NanoSec) Then
            Dim hasPaused As Boolean = False
            If player.State = PlayerState.Playing Then
                player.Pause()
            Else
                hasPaused = True
            End If
            chapterRefTimes.Add(player.CurrentPositionIn100NanoSec)
            chapterRefTimes.Sort()

            ' After sorting, IndexOf finds the new time's position. This is reliable because
            ' duplicates were refused above.
            Dim index As Integer = chapterRefTimes.IndexOf(player.CurrentPositionIn100NanoSec)
            DisplayInsertedChapterSplit(index)

            If Not hasPaused Then player.Play()
        Else
            MsgBox("The video already has a break in this location. Please select another location.", MsgBoxStyle.Information, "ElvaRia Video Editor")
        End If

        updatePlayerPositionTimer.Start()
        updateSliderPositionTimer.Start()
    End Sub


    ''' <summary>
    ''' Returns the row whose range [start, end) holds refTime. For example, with {0, 100, 200,
    ''' 300}, the loop tests [0,100) and [100,200), and the last pair [200,300) returns 2. A time of
    ''' exactly 300, or fewer than two times, gives 0.
    ''' </summary>
    Private Function GetCurrentChapterAt(ByVal refTime As Long) As Integer
        If chapterRefTimes.Count <= 1 Then
            Return 0
        End If

        Dim i As Integer = 0

        While i < chapterRefTimes.Count - 2
            Dim refTimeLower As Long = chapterRefTimes(i)
            Dim refTimeUpper As Long = chapterRefTimes(i + 1)

            If refTimeLower <= refTime And refTime < refTimeUpper Then
                Return i
            End If

            i += 1
        End While

        If refTime >= chapterRefTimes(chapterRefTimes.Count - 2) And refTime < chapterRefTimes(chapterRefTimes.Count - 1) Then
            Return i
        End If

        'Should never reach here
        Return 0
    End Function


    Private Function TimeNotation(ByVal refTime As Long) As String
        Dim iseconds As Integer
        Dim iminutes As Integer
        Dim ihours As Integer
        ' The parameter is in 100-nanosecond units. For example,
        ' 37,230,000,000 becomes 3723 s, which is shown as "01:02:03".
        Dim tmpseconds As Double = refTime / ONE_HUNDRED_NANO_SECS

        Try
            ' Rounding happens before the split into parts. For example, 59.6 s rounds to 60 and
            ' is shown as "00:01:00".
            iseconds = System.Math.Round(System.Math.Round(tmpseconds) Mod 60)
        Catch ex As Exception
        End Try

        iminutes = System.Math.Floor(System.Math.Round(tmpseconds) / 60) Mod 60
        ihours = System.Math.Floor(System.Math.Round(tmpseconds) / 3600)
        Dim stimeseconds As String = iseconds.ToString
        Dim stimeminutes As String = iminutes.ToString
        Dim stimehours As String = ihours.ToString

        TimeNotation = stimehours.PadLeft(2, "0"c) & ":" & stimeminutes.PadLeft(2, "0"c) & ":" & _
        stimeseconds.PadLeft(2, "0"c)
    End Function


    ''' <summary>
    ''' Splits a number of seconds into zero-padded hours, minutes and seconds. For example, 3723.4
    ''' rounds to 3723 and gives "01", "02", "03". Hours are not capped at 24.
    ''' </summary>
    Private Function TimeNotationInArray(ByVal seconds As Double) As String()
        Dim tmpseconds As Long = Convert.ToInt64(Math.Round(seconds)) ' seconds is 0.9999 sometimes - this prevents reporting that it's 1 second instead of 0 seconds
        Dim tmpminutes As Double = tmpseconds / 60
        tmpminutes = Math.Floor(tmpminutes)
        Dim tmphours As Double = tmpminutes / 60
        tmphours = Math.Floor(tmphours)
        tmpseconds = tmpseconds Mod 60
        tmpminutes = tmpminutes Mod 60
        Dim stimeseconds As String = tmpseconds.ToString
        Dim stimeminutes As String = tmpminutes.ToString
        Dim stimehours As String = tmphours.ToString

        Dim timeArray(2) As String

        timeArray(0) = stimehours.PadLeft(2, "0"c)
        timeArray(1) = stimeminutes.PadLeft(2, "0"c)
        timeArray(2) = stimeseconds.PadLeft(2, "0"c)

        Return timeArray
    End Function

    ''' <summary>
    ''' Each selected index must be exactly one more than the previous. For example, {1, 2, 4} fails
    ''' at 2 versus 4.
    ''' </summary>
    Private Function CheckSelectedChapters() As Boolean
        Dim i As Integer = 0

        Do While (i < Me.ListViewChapterSplitTimes.SelectedIndices.Count - 1)
            If Me.ListViewChapterSplitTimes.SelectedIndices(i) <> Me.ListViewChapterSplitTimes.SelectedIndices(i + 1) - 1 Then
                Return False
            End If
            i = i + 1
        Loop

        Return True
    End Function

    ''' <summary>
    ''' Rebuilds every row from the sorted chapterRefTimes. Each row holds the name, the start and
    ''' end times in raw and in hh:mm:ss form, and a check mark, with Tag set to the 1-based chapter
    ''' number.
    ''' </summary>
    Private Sub DisplayChapterSplits()
        Dim k As Integer = 0

        chapterRefTimes.Sort()

        ListViewChapterSplitTimes.SuspendLayout()

        ListViewChapterSplitTimes.Items.Clear()

        RemoveSplitLabels()
        While k < chapterRefTimes.Count - 1
            userClickedChapterSplitBox = False
            Dim chapterName As String

            ' A custom name is used when one is stored for row k; otherwise the row gets a default
            ' "Chapter n" name.
            If IsCustomNamed(k) Then
                chapterName = GetCustomName(k)
            Else
                chapterName = "Chapter " & CStr(k + 1)
            End If

            ListViewChapterSplitTimes.Items.Add(chapterName)
            ListViewChapterSplitTimes.Items(k).SubItems.Add(chapterRefTimes.Item(k).ToString)
            ListViewChapterSplitTimes.Items(k).SubItems.Add(chapterRefTimes.Item(k + 1).ToString)
            ListViewChapterSplitTimes.Items(k).SubItems.Add(TimeNotation(chapterRefTimes.Item(k)))
            ListViewChapterSplitTimes.Items(k).SubItems.Add(TimeNotation(chapterRefTimes.Item(k + 1)))
            ListViewChapterSplitTimes.Items(k).Checked = True

            ListViewChapterSplitTimes.Items(k).Tag = k + 1

            ' Split labels are drawn only for inner boundaries, because time 0 is the first start
            ' and not a split.
            If k > 0 Then
                AddSplitLabel(chapterRefTimes.Item(k))
            End If

            k = k + 1
        End While

        ' The subtitle column is filled after all rows exist, since it is looked up per row.
        ProcessSubtitlesInfo(chapterRefTimes)

        ListViewChapterSplitTimes.ResumeLayout()
    End Sub

    Private Sub ProcessSubtitlesInfo(ByVal reftimes As List(Of Long))
        'copy the list of reftimes, starting from the 2nd position
        Dim chapterReftimes(reftimes.Count - 3) As Long
        reftimes.CopyTo(1, chapterReftimes, 0, reftimes.Count - 2)

        ' The subtitle file is looked for next to the video, under the same name with an "srt"
        ' extension. The result is read as one flag per chapter row.
        Dim hasSubtitleAtChapter() As Boolean = SrtUtilities.HasSubtitles(IO.Path.ChangeExtension(videofilename, "srt"), chapterReftimes)

        For chapterIndex As Integer = 0 To ListViewChapterSplitTimes.Items.Count - 1
            Dim hasSubtitleStr As String = ""
            If hasSubtitleAtChapter(chapterIndex) Then
                hasSubtitleStr = "Yes"
            Else
                hasSubtitleStr = "No"
            End If

            Dim chapterItem As ListViewItem = ListViewChapterSplitTimes.Items(chapterIndex)
            ' A subitem is added only when the subtitle column is still missing; otherwise its
            ' text is replaced. This way repeated redraws do not add extra columns.
            If chapterItem.SubItems.Count <= Me.subtitlesColumnHeader.Index Then
                chapterItem.SubItems.Add(hasSubtitleStr) 'new subitem
            Else
                chapterItem.SubItems(Me.subtitlesColumnHeader.Index).Text = hasSubtitleStr 'replaces the current subitem
            End If
        Next
    End Sub

End Class
