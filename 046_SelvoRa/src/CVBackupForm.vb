' Windows form that lets the user pick a backup target folder and a schedule, saves them through
' CvBackupConfiguration, and runs a CVBackup job on a worker thread. On load it restores the saved
' settings. When the target folder exists, it also starts a second worker running
' DisplayBackupJobDetails to fill in the pending counts. Both workers get this form as their
' progress displayer, and the IBackupProgressDisplayer methods at the end write each reported
' number to its label through CvUiUtil. CVBackup's started, finished and aborted events switch the
' cursor and buttons. Starting a backup stops the details worker first, and closing the form
' aborts both workers.
Imports System.IO
Imports System.ComponentModel
Imports System.Threading

Imports ElvaRiaPackageUtil
Imports ElvaRia.CvControls
Imports ElvaRiaPackageUtil.Log

Public Class CVBackupForm
    Implements IBackupProgressDisplayer

#Region "declarations"
    ''' <summary>
    ''' Stays False until the first backup starts, so a RestoreBackupForm call made from Load leaves
    ''' the schedule group disabled whatever the saved setting is.
    ''' </summary>
    Private scheduleEnabledBeforeBackupProcess As Boolean = False

    ''' <summary>
    ''' Each thread field is replaced on every start call and aborted by the matching stop call.
    ''' Both are foreground threads, so they keep the process alive until they end or are aborted.
    ''' </summary>
    Private queryDetailThread As System.Threading.Thread
    Private backupDataThread As System.Threading.Thread

    ''' <summary>
    ''' SaveConfiguration compares the textbox against this value to ask before the backup path
    ''' changes. It is empty until a non-empty path is loaded or saved, so the first save never
    ''' asks.
    ''' </summary>
    Private origBackupPath As String

#End Region

#Region "Construction and destruction"
    Public Sub New()
        MyBase.New()

        '
        ' Required for Windows Form Designer support
        '
        InitializeComponent()
    End Sub

#End Region

#Region "Initialisation and Termination"
    Private Sub CVBackupForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ManifestFileWriter.WriteManifest()

        ' Settings are read only when the configuration file exists; otherwise the new object's
        ' own starting values are shown.
        Dim backupConfig As New CvBackupConfiguration
        Dim configFilePath As String = CvBackupConfiguration.GetConfigurationFilePath
        If Not String.IsNullOrEmpty(configFilePath) AndAlso File.Exists(configFilePath) Then
            backupConfig.LoadConfiguration()
        End If

        If Not String.IsNullOrEmpty(backupConfig.TargetDirPath) Then
            Me.origBackupPath = backupConfig.TargetDirPath
        End If

        ' Assigning the text raises TextChanged, which turns on Apply; Apply is turned off again
        ' once all controls are filled.
        Me.txtBackupTargetPath.Text = backupConfig.TargetDirPath
        If String.IsNullOrEmpty(backupConfig.TargetDirPath) Then
            Me.beginBackupButton.Enabled = False
        Else
            Me.beginBackupButton.Enabled = True
        End If

        ' Any frequency other than exactly "Daily" or "Weekly", including an empty one, selects
        ' Monthly.
        If backupConfig.ScheduleFrequency = "Daily" Then
            ScheduleDailyRadio.Checked = True
        ElseIf backupConfig.ScheduleFrequency = "Weekly" Then
            ScheduleWeeklyRadio.Checked = True
        Else
            ScheduleMonthlyRadio.Checked = True
        End If

        scheduleCheckBox.Checked = backupConfig.IsScheduled
        scheduleGroupBox.Enabled = backupConfig.IsScheduled
        ' Selects the combo entry equal to the saved time string. If none matches, for example a
        ' saved time no longer in the list, the first entry is selected instead.
        For i As Integer = 0 To ScheduleTimeCombo.Items.Count - 1
            If ScheduleTimeCombo.Items(i) = backupConfig.ScheduleTimeString Then
                ScheduleTimeCombo.SelectedItem = ScheduleTimeCombo.Items(i)
                Exit For
            End If
        Next

        If ScheduleTimeCombo.SelectedItem Is Nothing Then
            ScheduleTimeCombo.SelectedItem = ScheduleTimeCombo.Items(0)
        End If

        ' Three tooltip sets cover the in-session counts, the pending-since-last-backup counts and
        ' the grand totals, matching the three label groups the progress setters write to.
        progressToolTip.SetToolTip(Me.chapterProgressLabel, "Video files being backed up in this session")
        progressToolTip.SetToolTip(Me.audioProgressLabel, "Audio files being backed up in this session")
        progressToolTip.SetToolTip(Me.imageProgressLabel, "Image files being backed up in this session")
        progressToolTip.SetToolTip(Me.loProgressLabel, "Learning Object files being backed up in this session")
        progressToolTip.SetToolTip(Me.resourceProgressLabel, "Resource files being backed up in this session")
        progressToolTip.SetToolTip(Me.coverProgressLabel, "Cover Image files being backed up in this session")
        progressToolTip.SetToolTip(Me.subtitleProgressLabel, "Subtitle files being backed up in this session")
        progressToolTip.SetToolTip(Me.lblLocalCacheChapterInProgress, "Local Cache files being backed up in this session")

        progressToolTip.SetToolTip(Me.chapterTotalLabel, "Total pending video files since last backup")
        progressToolTip.SetToolTip(Me.audioTotalLabel, "Total pending audio files since last backup")
        progressToolTip.SetToolTip(Me.imageTotalLabel, "Total pending image files since last backup")
        progressToolTip.SetToolTip(Me.loTotalLabel, "Total pending learning object files since last backup")
        progressToolTip.SetToolTip(Me.resourceTotalLabel, "Total pending resource files since last backup")
        progressToolTip.SetToolTip(Me.coverTotalLabel, "Total pending cover image files since last backup")
        progressToolTip.SetToolTip(Me.subtitleTotalLabel, "Total pending subtitle files since last backup")
        progressToolTip.SetToolTip(Me.lblLocalCacheTotalChaptersInProgress, "Total pending local cache files since last backup")

        progressToolTip.SetToolTip(Me.totalChaptersLabel, "Total video files to backup")
        progressToolTip.SetToolTip(Me.totalAudioLabel, "Total audio files to backup")
        progressToolTip.SetToolTip(Me.totalImageLabel, "Total image files to backup")
        progressToolTip.SetToolTip(Me.totalLoLabel, "Total learning object files to backup")
        progressToolTip.SetToolTip(Me.totalResourcesLabel, "Total resource files to backup")
        progressToolTip.SetToolTip(Me.totalCoversLabel, "Total cover image files to backup")
        progressToolTip.SetToolTip(Me.totalSubtitlesLabel, "Total subtitle files to backup")
        progressToolTip.SetToolTip(Me.lblLocalCacheTotalChapters, "Total local cache files to backup")

        'Sets paths
        Using cvn As New ElvaRiaPackageUtil.CvNetEx
            Me.lblDbFilePath.Text = cvn.GetLibraryServerDatabasePath()
            Me.lblDataDirPath.Text = cvn.GetLibraryServerDataPath()

            Dim localCachePath As String = cvn.GetLibraryServerLocalCachePath()
            If String.IsNullOrEmpty(localCachePath) Then
                Me.txtLocalCachDirPath.Text = Me.lblDataDirPath.Text
            Else
                Me.txtLocalCachDirPath.Text = localCachePath
            End If

        End Using

        ' Filling the controls above fires the change handlers that enable Apply; this resets it
        ' so the form opens with nothing pending to apply.
        ScheduleApplyButton.Enabled = False

        ' There are three outcomes. An existing target folder starts the details query. A missing
        ' folder only shows a warning and leaves the counts empty. No path resets the controls
        ' through RestoreBackupForm.
        If Not String.IsNullOrEmpty(backupConfig.TargetDirPath) Then
            If Directory.Exists(backupConfig.TargetDirPath) Then
                Me.StartQueryBackupDetails()
            Else
                Dim m As String = String.Empty
                ' Each {0} inserts vbCrLf, so the doubled placeholders put the path on its own
                ' line between blank lines.
                m = String.Format("ElvaRia Backup Utility cannot find the backup target path:{0}{0}{1}{0}{0}If it is a mapped driver path, please use the full UNC path instead.", vbCrLf, backupConfig.TargetDirPath)
                MessageBox.Show(Me, m, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Else
            Me.RestoreBackupForm()
        End If


    End Sub
    ''' <summary>
    ''' Aborting both workers here matters because they are foreground threads, which would
    ''' otherwise keep the process running after the form is gone.
    ''' </summary>
    Private Sub CVBackupForm_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Me.StopBackupData()
        Me.StopQueryBackupDetails()

    End Sub

    ''' <summary>
    ''' Asks for confirmation only while the backup thread is alive. Answering No cancels the close;
    ''' Yes lets the Closed handler abort the thread.
    ''' </summary>
    Private Sub CVBackupForm_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        Dim backupInProgress As Boolean = False

        Try
            ' ThreadState is a bit set, so the test masks the Stopped and Aborted flags. A Running
            ' thread has neither flag, gives 0 and counts as in progress; a Stopped one gives
            ' non-zero. A backup never started leaves the field Nothing, so the form closes
            ' without asking.
            If Me.backupDataThread IsNot Nothing AndAlso (Me.backupDataThread.ThreadState And (Threading.ThreadState.Stopped Or _
                                                                          Threading.ThreadState.Aborted)) = 0 Then
                backupInProgress = True
            End If
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.CvLogger).RecordMessage(ex, Nothing, "{6A52F70D-359A-4D82-8696-D7CA0B0C3C75}")
        End Try

        If backupInProgress Then
            If MsgBox("Closing the ElvaRia Backup Utility will cancel the current backup process." & vbCrLf & vbCrLf & _
                           "Are you sure that you wish to close ElvaRia Backup Utility?", _
                               MsgBoxStyle.Information + MsgBoxStyle.YesNo, "ElvaRia") = MsgBoxResult.No Then

                e.Cancel = True

            End If

        End If

    End Sub
#End Region

#Region "Form Event Handlers"

    ''' <summary>
    ''' The chosen folder is refused when its drive root matches that of the data directory or the
    ''' database file. With data at D:\Data, a pick of D:\Backup has root D:\ and is rejected, while
    ''' E:\Backup is accepted and enables Begin and Apply. A cancelled dialog changes nothing.
    ''' </summary>
    Private Sub selectTargetPathButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles selectTargetPathButton.Click
        Dim folderBrowser As New FolderBrowserDialog
        folderBrowser.Description = "Please select a target path for ElvaRia data backup"

        If folderBrowser.ShowDialog() = DialogResult.OK Then

            If Path.GetPathRoot(Me.lblDataDirPath.Text) = Path.GetPathRoot(folderBrowser.SelectedPath) Then
                MsgBox("The selected location cannot be on the same drive as ElvaRia Publisher or data. Please select another folder.", MsgBoxStyle.Information, Me.Text)

            ElseIf Path.GetPathRoot(Me.lblDbFilePath.Text) = Path.GetPathRoot(folderBrowser.SelectedPath) Then
                MsgBox("The selected location cannot be on the same drive as ElvaRia Publisher or data. Please select another folder.", MsgBoxStyle.Information, Me.Text)

            Else
                Me.txtBackupTargetPath.Text = folderBrowser.SelectedPath
                Me.beginBackupButton.Enabled = True
                Me.ScheduleApplyButton.Enabled = True

            End If

        End If


    End Sub

    ''' <summary>
    ''' Stops the details query first so only the backup thread runs, then saves the settings. If
    ''' saving fails or is declined, no backup starts.
    ''' </summary>
    Private Sub beginBackupButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles beginBackupButton.Click
        Me.SetStatusText("Starting backup process...")
        Me.StopQueryBackupDetails()

        If Me.SaveConfiguration Then
            Me.ScheduleApplyButton.Enabled = False

            ' When another process is already backing up, the settings stay saved and Apply is
            ' disabled, but no thread is started and the status text is cleared.
            If CVBackup.IsBackupInOtherProcess() Then
                'A backup process is already running in the background.

                Me.SetStatusText(String.Empty)

                MsgBox("" _
                      & String.Format("A scheduled backup is running at the moment. Please wait until the backup process finishes.{0}{0}" _
                      & "Alternatively please untick 'Schedule Backup' option, press 'Apply' and then press 'Backup Now' button to proceed.", ControlChars.NewLine), _
                       MsgBoxStyle.Exclamation, "ElvaRia Backup Utility")

            Else
                ' This records whether scheduling is ticked when the backup starts.
                ' RestoreBackupForm uses it to decide whether scheduleGroupBox is re-enabled
                ' when the backup ends.
                Me.scheduleEnabledBeforeBackupProcess = Me.scheduleCheckBox.Checked

                ' Locks the target and schedule controls for the run; RestoreBackupForm unlocks
                ' them when the finished or aborted handler runs.
                Me.beginBackupButton.Enabled = False
                Me.backupProgressGroupBox.Enabled = True
                Me.targetDataGroupBox.Enabled = False
                Me.scheduleGroupBox.Enabled = False
                Me.scheduleCheckBox.Enabled = False

                Me.StartBackupData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Aborts the thread without waiting for it. The wait cursor and the disabled Stop button stay
    ''' until RestoreBackupForm runs and resets the cursor.
    ''' </summary>
    Private Sub stopBackupButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles stopBackupButton.Click
        Me.Cursor = Cursors.WaitCursor
        Me.stopBackupButton.Enabled = False
        Me.StopBackupData()
    End Sub

    ''' <summary>
    ''' Opens the Files subfolder of the target path in the shell. Any failure, such as a missing
    ''' folder or an empty path, is swallowed, so a click never shows an error.
    ''' </summary>
    Private Sub lblBackupFileDirPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblBackupFileDirPath.Click
        Try
            Process.Start(Me.txtBackupTargetPath.Text & "\Files\")
        Catch ex As Exception
            'do nothing
        End Try

    End Sub
    ''' <summary>
    ''' Same pattern as the Files link, for the Resources subfolder.
    ''' </summary>
    Private Sub lblBackupResourceDirPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblBackupResourceDirPath.Click
        Try
            Process.Start(Me.txtBackupTargetPath.Text & "\Resources\")
        Catch ex As Exception
            'do nothing
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern, for the CoverImages subfolder.
    ''' </summary>
    Private Sub lblBackupCoverImageDirPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblBackupCoverImageDirPath.Click
        Try
            Process.Start(Me.txtBackupTargetPath.Text & "\CoverImages\")
        Catch ex As Exception
            'do nothing
        End Try
    End Sub
    ''' <summary>
    ''' Apply stays enabled when SaveConfiguration returns False, so the unsaved changes remain
    ''' marked.
    ''' </summary>
    Private Sub ScheduleApplyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ScheduleApplyButton.Click
        If Me.SaveConfiguration() Then
            Me.ScheduleApplyButton.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' The radio, combo, checkbox and textbox handlers only mark the settings as unsaved by
    ''' enabling Apply; none of them saves anything.
    ''' </summary>
    Private Sub ScheduleDailyRadio_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ScheduleDailyRadio.CheckedChanged
        If Not Me.ScheduleApplyButton.Enabled Then
            Me.ScheduleApplyButton.Enabled = True
        End If
    End Sub
    Private Sub ScheduleWeeklyRadio_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ScheduleWeeklyRadio.CheckedChanged
        If Not Me.ScheduleApplyButton.Enabled Then
            Me.ScheduleApplyButton.Enabled = True
        End If
    End Sub

    Private Sub ScheduleMonthlyRadio_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ScheduleMonthlyRadio.CheckedChanged
        If Not Me.ScheduleApplyButton.Enabled Then
            Me.ScheduleApplyButton.Enabled = True
        End If
    End Sub
    Private Sub ScheduleTimeCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ScheduleTimeCombo.SelectedIndexChanged
        Me.ScheduleApplyButton.Enabled = True
    End Sub
    ''' <summary>
    ''' Wired to CheckStateChanged. The schedule group follows the box, so frequency and time can be
    ''' edited only while scheduling is ticked.
    ''' </summary>
    Private Sub ScheduleCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles scheduleCheckBox.CheckStateChanged
        Me.scheduleGroupBox.Enabled = Me.scheduleCheckBox.Checked
        Me.ScheduleApplyButton.Enabled = True
    End Sub
    Private Sub lblBackupSubtitleDirPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblBackupSubtitleDirPath.Click
        Try
            Process.Start(Me.txtBackupTargetPath.Text & "\Subtitles\")
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Saves only when Apply shows pending changes; Close runs whether the save succeeded or was
    ''' declined.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If Me.ScheduleApplyButton.Enabled Then
            Me.ScheduleApplyButton_Click(sender, e)
        End If
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub txtBackupTargetPath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtBackupTargetPath.TextChanged
        If Not Me.ScheduleApplyButton.Enabled Then
            Me.ScheduleApplyButton.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Validates a typed path when focus leaves the box. An empty box is ignored. A missing folder,
    ''' or one on the data or database drive, only shows a message and leaves the text as typed;
    ''' Begin and Apply are enabled only for a valid folder. Any exception is shown in full in a
    ''' message box.
    ''' </summary>
    Private Sub txtBackupTargetPath_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtBackupTargetPath.Leave
        Try

            Dim targetPath As String = Me.txtBackupTargetPath.Text

            If String.IsNullOrEmpty(targetPath) Then
                Return
            End If

            If IO.Directory.Exists(targetPath) = False Then
                MsgBox("The selected location cannot be found. Please select another folder.", MsgBoxStyle.Information, Me.Text)

            ElseIf Path.GetPathRoot(Me.lblDataDirPath.Text) = Path.GetPathRoot(targetPath) Then
                MsgBox("The selected location cannot be on the same drive as ElvaRia Publisher or data. Please select another folder.", MsgBoxStyle.Information, Me.Text)

            ElseIf Path.GetPathRoot(Me.lblDbFilePath.Text) = Path.GetPathRoot(targetPath) Then
                MsgBox("The selected location cannot be on the same drive as ElvaRia Publisher or data. Please select another folder.", MsgBoxStyle.Information, Me.Text)

            Else
                Me.beginBackupButton.Enabled = True
                Me.ScheduleApplyButton.Enabled = True

            End If

        Catch ex As Exception

            MsgBox(ex.ToString)

        End Try
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Builds a fresh CvBackupConfiguration from the controls and saves it. Returns False without
    ''' saving when the path is empty, the user declines a path change, or scheduling is on with the
    ''' "-----" time entry.
    ''' </summary>
    Private Function SaveConfiguration() As Boolean
        Dim targetDirPath As String = Me.txtBackupTargetPath.Text
        Dim backupConfig As New CvBackupConfiguration

        If String.IsNullOrEmpty(targetDirPath) Then
            MsgBox("Please provide the target path to backup your files.", vbExclamation, Me.Text)
            Return False
        End If

        If Not String.IsNullOrEmpty(Me.origBackupPath) AndAlso _
            Me.origBackupPath <> targetDirPath Then
            If MsgBox("Are you sure you wish to change your backup path?", _
                      vbYesNo + vbInformation, Me.Text) = MsgBoxResult.No Then
                Return False
            End If
        End If

        ' origBackupPath is updated before the schedule time is checked. If that check then fails,
        ' the next save with the same path does not ask for confirmation again.
        Me.origBackupPath = targetDirPath

        backupConfig.TargetDirPath = targetDirPath
        backupConfig.IsScheduled = Me.scheduleCheckBox.Checked

        ' If no radio is checked, the frequency keeps the new object's own value.
        If Me.ScheduleDailyRadio.Checked Then
            backupConfig.ScheduleFrequency = "Daily"
        ElseIf Me.ScheduleWeeklyRadio.Checked Then
            backupConfig.ScheduleFrequency = "Weekly"
        ElseIf Me.ScheduleMonthlyRadio.Checked Then
            backupConfig.ScheduleFrequency = "Monthly"
        End If

        ' The time is checked and stored only when scheduling is on; the "-----" entry is rejected
        ' as not a valid time.
        If backupConfig.IsScheduled Then
            If Me.ScheduleTimeCombo.SelectedItem.ToString = "-----" Then
                MsgBox("Please select a valid time from the options box to schedule your backup.", vbInformation, Me.Text)
                Return False
            End If

            backupConfig.ScheduleTimeString = Me.ScheduleTimeCombo.SelectedItem.ToString

        End If

        backupConfig.SaveConfiguration()

        Return True

    End Function

#Region "Update user interface states"
    ''' <summary>
    ''' Returns the form to its idle layout: Begin enabled and in front of Stop, target controls
    ''' editable, default cursor. Every change goes through CvUiUtil, like the event handlers.
    ''' Progress controls are left enabled so the last counts stay readable.
    ''' </summary>
    Private Sub RestoreBackupForm()

        CvUiUtil.UpdateControlEnableStatus(Me.beginBackupButton, True)
        CvUiUtil.PerformAction(Me.beginBackupButton, "BringToFront")

        CvUiUtil.UpdateControlEnableStatus(Me.stopBackupButton, False)
        CvUiUtil.PerformAction(Me.stopBackupButton, "SendToBack")

        CvUiUtil.UpdateControlEnableStatus(Me.targetDataGroupBox, True)
        CvUiUtil.UpdateControlEnableStatus(Me.scheduleCheckBox, True)
        CvUiUtil.UpdateControlEnableStatus(Me.scheduleGroupBox, Me.scheduleEnabledBeforeBackupProcess)
        CvUiUtil.UpdateControlEnableStatus(Me.txtBackupTargetPath, True)

        CvUiUtil.UpdateControlEnableStatus(Me.backupProgressGroupBox, True)
        CvUiUtil.UpdateCursor(Me, Cursors.Default)

    End Sub
#End Region


#End Region

#Region "Query"

    ''' <summary>
    ''' Aborts any earlier query, then runs DisplayBackupJobDetails of a new CVBackup on a
    ''' below-normal-priority thread. That CVBackup gets this form as its displayer and its events
    ''' wired to the OnQuery handlers. Start returns at once; counts arrive later through the
    ''' displayer methods.
    ''' </summary>
    Private Sub StartQueryBackupDetails()

        Me.StopQueryBackupDetails()

        Dim backup As New CVBackup
        Try
            AddHandler backup.ProcedureAborted, AddressOf Me.OnQueryAborted
            AddHandler backup.ProcedureFinished, AddressOf Me.OnQueryFinished
            AddHandler backup.ProcedureStarted, AddressOf Me.OnQueryStarted

            backup.ProgressDisplayer = Me

            Me.queryDetailThread = New System.Threading.Thread( _
                         New System.Threading.ThreadStart(AddressOf backup.DisplayBackupJobDetails))

            Me.queryDetailThread.IsBackground = False
            Me.queryDetailThread.Priority = System.Threading.ThreadPriority.BelowNormal

            Me.queryDetailThread.Start()

        Catch aex As System.Threading.ThreadAbortException
            System.Console.WriteLine(aex.ToString)

        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.CvLogger).RecordMessage(ex, Nothing, "{8EE3396A-F755-4ED4-8E54-52AF1F6A10D2}")

        End Try

    End Sub

    ''' <summary>
    ''' Abort is requested without Join, so the thread may still be running briefly after this
    ''' returns. A Nothing field means no query was ever started.
    ''' </summary>
    Private Sub StopQueryBackupDetails()
        Try
            If Not Me.queryDetailThread Is Nothing Then
                Me.queryDetailThread.Abort()
            End If
        Catch aex As System.Threading.ThreadAbortException
            System.Console.WriteLine(aex.ToString)
        Catch ex As System.Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.CvLogger).RecordMessage(ex, Nothing, "{7FCFBD15-3B20-481F-A885-59B90C6E04F8}")
        End Try

    End Sub

    ''' <summary>
    ''' The query shows a wait cursor. Both the finished and aborted handlers restore the default
    ''' cursor and enable Begin, so a stopped query still lets a backup start.
    ''' </summary>
    Private Sub OnQueryStarted(ByVal sender As Object, ByVal e As EventArgs)
        CvUiUtil.UpdateCursor(Me, Cursors.WaitCursor)
    End Sub

    Private Sub OnQueryAborted(ByVal sender As Object, ByVal e As EventArgs)
        CvUiUtil.UpdateCursor(Me, Cursors.Default)
        CvUiUtil.UpdateControlEnableStatus(Me.beginBackupButton, True)
    End Sub

    Private Sub OnQueryFinished(ByVal sender As Object, ByVal e As EventArgs)
        CvUiUtil.UpdateCursor(Me, Cursors.Default)
        CvUiUtil.UpdateControlEnableStatus(Me.beginBackupButton, True)
    End Sub

#End Region

#Region "Backup Process"

    ''' <summary>
    ''' Mirrors StartQueryBackupDetails for CVBackup.BeginBackup with the OnBackup handlers. Any
    ''' earlier backup thread is aborted first, so only one runs from this form.
    ''' </summary>
    Private Sub StartBackupData()

        Dim backup As CVBackup = Nothing
        Me.StopBackupData()

        Try
            backup = New CVBackup

            AddHandler backup.ProcedureAborted, AddressOf Me.OnBackupAborted
            AddHandler backup.ProcedureFinished, AddressOf Me.OnBackupFinished
            AddHandler backup.ProcedureStarted, AddressOf Me.OnBackupStarted

            backup.ProgressDisplayer = Me

            Me.backupDataThread = New System.Threading.Thread( _
                         New System.Threading.ThreadStart(AddressOf backup.BeginBackup))

            Me.backupDataThread.IsBackground = False
            Me.backupDataThread.Priority = System.Threading.ThreadPriority.BelowNormal

            Me.backupDataThread.Start()

        Catch aex As System.Threading.ThreadAbortException
            System.Console.WriteLine(aex.ToString)

        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.CvLogger).RecordMessage(ex, Nothing, "{F7186A3B-5770-432B-88E2-991ECA6D506E}")

        End Try

    End Sub

    ''' <summary>
    ''' Also called from the Closed handler and the Stop button; it does not wait for the thread to
    ''' end.
    ''' </summary>
    Private Sub StopBackupData()
        'Stops the backup process.

        Try
            If Not Me.backupDataThread Is Nothing Then
                Me.backupDataThread.Abort()
            End If
        Catch aex As System.Threading.ThreadAbortException
            System.Console.WriteLine(aex.ToString)
        Catch ex As System.Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.CvLogger).RecordMessage(ex, Nothing, "{DE8EBBCA-251F-4779-931F-9AE13DAC2863}")
        End Try
    End Sub

    ''' <summary>
    ''' The AppStarting cursor leaves the form usable during the run. Begin goes behind while Stop
    ''' comes to the front and is enabled, so the two buttons swap by z-order.
    ''' </summary>
    Private Sub OnBackupStarted(ByVal sender As Object, ByVal e As EventArgs)
        CvUiUtil.UpdateCursor(Me, Cursors.AppStarting)

        CvUiUtil.PerformAction(Me.beginBackupButton, "SendToBack")
        CvUiUtil.UpdateControlEnableStatus(Me.stopBackupButton, True)
        CvUiUtil.PerformAction(Me.stopBackupButton, "BringToFront")
    End Sub

    ''' <summary>
    ''' Shows an error box only when the arguments are CvBackupEventArgs carrying a message. Plain
    ''' EventArgs just set the status text and restore the form.
    ''' </summary>
    Private Sub OnBackupAborted(ByVal sender As Object, ByVal e As EventArgs)
        Me.SetStatusText("Backup stopped.")

        If TypeOf e Is CvBackupEventArgs Then
            Dim ce As CvBackupEventArgs = CType(e, CvBackupEventArgs)
            CvUiUtil.ShowMessage(Me, System.Windows.Forms.MessageBoxButtons.OK, Me.Text, System.Windows.Forms.MessageBoxDefaultButton.Button1, System.Windows.Forms.MessageBoxIcon.Error, ce.Message)
        End If

        Me.RestoreBackupForm()
    End Sub

    Private Sub OnBackupFinished(ByVal sender As Object, ByVal e As EventArgs)
        Me.SetStatusText("Backup completed.")
        Me.RestoreBackupForm()
    End Sub

    ''' <summary>
    ''' Each count setter writes its number as text to one label through CvUiUtil.UpdateControlText.
    ''' Processed setters fill the in-session labels, ToBackup setters the pending labels, and
    ''' SetTotalNumberOf setters the totals.
    ''' </summary>
    Public Sub SetNumberOfAudioChaptersProcessed(ByVal number As Integer) _
        Implements IBackupProgressDisplayer.SetNumberOfAudioChaptersProcessed
        CvUiUtil.UpdateControlText(Me.audioProgressLabel, number.ToString)
    End Sub

    Public Sub SetNumberOfAudioChaptersToBackup(ByVal number As Integer) _
        Implements IBackupProgressDisplayer.SetNumberOfAudioChaptersToBackup
        CvUiUtil.UpdateControlText(Me.audioTotalLabel, number.ToString)
    End Sub

    Public Sub SetNumberOfCoverImagesProcessed(ByVal number As Integer) _
    Implements IBackupProgressDisplayer.SetNumberOfCoverImagesProcessed
        CvUiUtil.UpdateControlText(Me.coverProgressLabel, number.ToString)
    End Sub

    Public Sub SetNumberOfCoverImagesToBackup(ByVal number As Integer) _
    Implements IBackupProgressDisplayer.SetNumberOfCoverImagesToBackup
        CvUiUtil.UpdateControlText(Me.coverTotalLabel, number.ToString)
    End Sub

    Public Sub SetNumberOfImageCollectionFilesProcessed(ByVal number As Integer) _
    Implements IBackupProgressDisplayer.SetNumberOfImageCollectionFilesProcessed
        CvUiUtil.UpdateControlText(Me.imageProgressLabel, number.ToString)
    End Sub

    Public Sub SetNumberOfImageCollectionFilesToBackup(ByVal number As Integer) _
    Implements IBackupProgressDisplayer.SetNumberOfImageCollectionFilesToBackup
        CvUiUtil.UpdateControlText(Me.imageTotalLabel, number.ToString)
    End Sub

    Public Sub SetNumberOfLearningObjectsProcessed(ByVal number As Integer) _
        Implements IBackupProgressDisplayer.SetNumberOfLearningObjectsProcessed
        CvUiUtil.UpdateControlText(Me.loProgressLabel, number.ToString)
    End Sub

    Public Sub SetNumberOfLearningObjectsToBackup(ByVal number As Integer) _
        Implements IBackupProgressDisplayer.SetNumberOfLearningObjectsToBackup
        CvUiUtil.UpdateControlText(Me.loTotalLabel, number.ToString)
    End Sub

    Public Sub SetNumberOfResourceFilesProcessed(ByVal number As Integer) _
                    Implements IBackupProgressDisplayer.SetNumberOfResourceFilesProcessed
        CvUiUtil.UpdateControlText(Me.resourceProgressLabel, number.ToString)
    End Sub

    Public Sub SetNumberOfResourceFilesToBackup(ByVal number As Integer) _
                    Implements IBackupProgressDisplayer.SetNumberOfResourceFilesToBackup
        CvUiUtil.UpdateControlText(Me.resourceTotalLabel, number.ToString)
    End Sub

    Public Sub SetNumberOfSubtitleFilesProcessed(ByVal number As Integer) _
        Implements IBackupProgressDisplayer.SetNumberOfSubtitleFilesProcessed
        CvUiUtil.UpdateControlText(Me.subtitleProgressLabel, number.ToString)
    End Sub

    Public Sub SetNumberOfSubtitleFilesToBackup(ByVal number As Integer) _
        Implements IBackupProgressDisplayer.SetNumberOfSubtitleFilesToBackup
        CvUiUtil.UpdateControlText(Me.subtitleTotalLabel, number.ToString)
    End Sub

    Public Sub SetNumberOfVideoChaptersProcessed(ByVal number As Integer) _
                    Implements IBackupProgressDisplayer.SetNumberOfVideoChaptersProcessed
        CvUiUtil.UpdateControlText(Me.chapterProgressLabel, number.ToString)
    End Sub

    Public Sub SetNumberOfVideoChaptersToBackup(ByVal number As Integer) _
                    Implements IBackupProgressDisplayer.SetNumberOfVideoChaptersToBackup
        CvUiUtil.UpdateControlText(Me.chapterTotalLabel, number.ToString)
    End Sub

    ''' <summary>
    ''' The local cache setters write to the lbl-prefixed labels: Processed goes to
    ''' lblLocalCacheChapterInProgress and ToBackup to lblLocalCacheTotalChaptersInProgress.
    ''' </summary>
    Public Sub SetNumberOfLocalCacheFilesProcessed(ByVal number As Integer) _
        Implements IBackupProgressDisplayer.SetNumberOfLocalCacheFilesProcessed
        CvUiUtil.UpdateControlText(Me.lblLocalCacheChapterInProgress, number.ToString)
    End Sub

    Public Sub SetNumberOfLocalCacheChaptersToBackup(ByVal number As Integer) _
        Implements IBackupProgressDisplayer.SetNumberOfLocalCacheChaptersToBackup
        CvUiUtil.UpdateControlText(Me.lblLocalCacheTotalChaptersInProgress, number.ToString)
    End Sub

    ''' <summary>
    ''' Clamps the value to the range 0 to 100 before setting the bar. For example, 150 shows as
    ''' 100, -5 as 0, and values inside the range pass through unchanged.
    ''' </summary>
    Public Sub SetProgress(ByVal number As Integer) Implements IBackupProgressDisplayer.SetProgress
        Dim tempNumber As Integer = number
        tempNumber = IIf(tempNumber > 100, 100, tempNumber)
        tempNumber = IIf(tempNumber < 0, 0, tempNumber)
        CvUiUtil.UpdateControlValue(Me.backupProgressBar, tempNumber)
    End Sub

    ''' <summary>
    ''' Divides by 1073741824 (1024 cubed) and rounds to one decimal place, so 1610612736 shows as
    ''' "1.5 GB" and 0 shows as "0 GB".
    ''' </summary>
    Public Sub SetSpaceRequiredInGB(ByVal number As Long) Implements IBackupProgressDisplayer.SetSpaceRequiredInGB
        Dim labelText As String = String.Format("Total disk space required for backup: {0} GB", Math.Round(number / 1073741824, 1))
        CvUiUtil.UpdateControlText(Me.totalDiskSpaceRequiredLabel, labelText)
    End Sub

    ''' <summary>
    ''' The form also calls this itself for its starting, stopped and completed messages.
    ''' </summary>
    Public Sub SetStatusText(ByVal status As String) Implements IBackupProgressDisplayer.SetStatusText
        CvUiUtil.UpdateControlText(Me.progressLabel, status)
    End Sub
    Public Sub SetTotalNumberOfAudioChapters(ByVal number As Integer) Implements IBackupProgressDisplayer.SetTotalNumberOfAudioChapters
        CvUiUtil.UpdateControlText(Me.totalAudioLabel, number.ToString)
    End Sub
    Public Sub SetTotalNumberOfCoverImages(ByVal number As Integer) Implements IBackupProgressDisplayer.SetTotalNumberOfCoverImages
        CvUiUtil.UpdateControlText(Me.totalCoversLabel, number.ToString)
    End Sub
    Public Sub SetTotalNumberOfImageCollectionFiles(ByVal number As Integer) Implements IBackupProgressDisplayer.SetTotalNumberOfImageCollectionFiles
        CvUiUtil.UpdateControlText(Me.totalImageLabel, number.ToString)
    End Sub
    Public Sub SetTotalNumberOfLearningObjects(ByVal number As Integer) Implements IBackupProgressDisplayer.SetTotalNumberOfLearningObjects
        CvUiUtil.UpdateControlText(Me.totalLoLabel, number.ToString)
    End Sub
    Public Sub SetTotalNumberOfResourceFiles(ByVal number As Integer) Implements IBackupProgressDisplayer.SetTotalNumberOfResourceFiles
        CvUiUtil.UpdateControlText(Me.totalResourcesLabel, number.ToString)
    End Sub
    Public Sub SetTotalNumberOfSubtitleFiles(ByVal number As Integer) Implements IBackupProgressDisplayer.SetTotalNumberOfSubtitleFiles
        CvUiUtil.UpdateControlText(Me.totalSubtitlesLabel, number.ToString)
    End Sub
    Public Sub SetTotalNumberOfVideoChapters(ByVal number As Integer) Implements IBackupProgressDisplayer.SetTotalNumberOfVideoChapters
        CvUiUtil.UpdateControlText(Me.totalChaptersLabel, number.ToString)
    End Sub
    Public Sub SetTotalNumberOfLocalCacheFiles(ByVal number As Integer) Implements IBackupProgressDisplayer.SetTotalNumberOfLocalCacheFiles
        CvUiUtil.UpdateControlText(Me.lblLocalCacheTotalChapters, number.ToString)
    End Sub
#End Region

End Class
