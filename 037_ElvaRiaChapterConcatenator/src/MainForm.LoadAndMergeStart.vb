' Runs the chapter-merging window and the queue that merges the chapters of selected videos, one
' video at a time. MainForm_Load reads saved settings and registry values, checks the data folders
' and the database, fills the video grid and starts a background control thread. That thread picks
' the first eligible selected row, hands it to StartMergeNewVideo on a worker thread, and then
' blocks on _queueEvent. The start button sets that event, and so does the end of each merge
' attempt unless the user pressed stop, so the next video gets picked. The shared isStopped flag,
' set by the stop button, decides whether a finished attempt records a failure and wakes the
' queue.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports CaptureAndConvert
Imports CaptureAndConvert.Utilities
Imports OBLETRA
Imports OBLETRA.Utility
Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.CvControls
Imports ElvaRia.Data.Local
Imports ElvaRia.License
Imports ElvaRia.License.Validator
Imports ElvaRia.Res
Imports ElvaRia.Upload.Components
Imports ElvaRia.VideoStitcher
Imports ElvaRiaPackageUtil
Imports System.Threading
Imports ElvaRiaPackageUtil.Log
Imports ZalroNex
Imports System.ComponentModel.Design

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IServiceProvider
    Implements IProgressMonitor

    'flag of user stop download 

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A non-empty saved setting replaces the current article value; an empty one leaves
        ' _kbArticle untouched.
        If Not String.IsNullOrEmpty(My.Settings.KbArticle) Then
            _kbArticle = My.Settings.KbArticle
        End If

        CV247SpashForm.Instance().RegisterEvent()

        Me.dgvVideos.GridColor = Color.IndianRed

        ' Only a machine reported as the library server may run this tool. On any other machine a
        ' message is shown and the application exits before the control thread is started.
        isLocalManager = LibraryInfoReader.IsLibraryServer

        If Not isLocalManager Then
            ShowMessageBox("Please start the ElvaRia Chapter Concatenator on a ElvaRia Publisher Service PC.", MsgBoxStyle.Information, "ElvaRia Chapter Concatenator")
            Application.Exit()
            Return
        End If

        ' The control thread starts before the grid is filled. Its first pass runs after a 100 ms
        ' sleep, queues at most one video, and then blocks on _queueEvent until the start button
        ' or a finished merge sets it.
        _controlThread.Start()
        ' Layout is resumed only near the end of a successful load. The early exits below leave it
        ' suspended because the application is closing.
        Me.SuspendLayout()

        ' Setting NullValue to Nothing makes image cells with no icon show blank instead of the
        ' grid's default missing-image picture.
        ForEach((From c As DataGridViewColumn In dgvVideos.Columns), Sub(c As DataGridViewColumn)
                                                                       If TypeOf c Is DataGridViewImageColumn Then
                                                                           c.DefaultCellStyle.NullValue = Nothing
                                                                       End If
                                                                   End Sub)

        Try
            ' Either dimension below the minimum causes an exit, so a 1024x576 screen is rejected
            ' on height alone. An exception while reading the screen is only logged, and loading
            ' continues.
            If (Screen.PrimaryScreen.Bounds.Height < 600) Or (Screen.PrimaryScreen.Bounds.Width < 800) Then
                MsgBox("This software requires a minimum screen resolution of 800x600 to operate", vbOKOnly + vbExclamation, Me.Text)
                Application.Exit()
                Return
            End If
        Catch x As Exception
            LogException(x)
        End Try

        Me.Text = "ElvaRia Chapter Concatenator" & GetCompatibilityModeText()

        CV247SpashForm.Instance().ShowSplash("Initializing data path...")

        ' The key is created if it is absent, not only opened. It is reused for the reads below
        ' and closed once they finish. Failing to get it ends the application.
        Dim key As Microsoft.Win32.RegistryKey = Nothing
        Try
            key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\ElvaRia\ElvaRia Library")
        Catch x As Exception
            MsgBox(String.Format("{0} was unable to access the Windows system registry. Error: -1004", "ElvaRia Chapter Concatenator") + vbCr + vbCr + "Please restart ElvaRia Publisher after confirming that you have sufficient security permissions to access the system registry." + vbCr + vbCr + "Please contact your system administrator." + vbCr + vbCr + "If this problem persists, please contact ElvaRia.", MsgBoxStyle.Critical + vbOKOnly, Me.Text)
            Application.Exit()
            Return
        End Try

        Try
            ' If the library reader throws, the database is assumed to be CVDB.mdb beside the
            ' executable.
            LibraryDatabasePath = LibraryInfoReader.DatabaseFilePath
        Catch ex As Exception
            LibraryDatabasePath = Application.StartupPath + "\CVDB.mdb"
        End Try

        Try
            ' DataPath always ends in exactly one backslash. A value such as D:\Data\\ is trimmed
            ' to D:\Data and one backslash is added back. A missing, empty or unreadable value
            ' falls back to the executable's folder.
            Dim value As String = CType(key.GetValue("DataPath"), String)
            If String.IsNullOrEmpty(value) Then
                DataPath = Application.StartupPath + "\"
            Else
                DataPath = value.TrimEnd("\"c) + "\"
            End If
        Catch x As Exception
            DataPath = Application.StartupPath + "\"
        End Try

        ' CheckPath shows its own error message, so a False result only needs the exit here.
        If Not CheckPath() Then
            Application.Exit()
            Return
        End If

        Try
            ' LocalCachePath keeps its earlier value unless the registry holds a non-empty string.
            Dim val As Object = key.GetValue("LocalCachePath")
            If val IsNot Nothing Then
                Dim path As String = CType(val, String)
                If Not String.IsNullOrEmpty(path) Then
                    LocalCachePath = path
                End If
            End If
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{33C69EA3-6BDD-42F5-9646-C0F6E7BD6660}")
        End Try

        CV247SpashForm.Instance().ShowSplash("Validating binary data removal status...")
        Try
            ' Any positive integer turns removal on. Zero, a negative number or a missing value
            ' leaves AllowBinaryDataRemoval as it was. A non-numeric value throws and is only
            ' logged.
            If key.GetValue("RemoveBinaryData") IsNot Nothing AndAlso CInt(key.GetValue("RemoveBinaryData")) > 0 Then
                AllowBinaryDataRemoval = True
            End If
        Catch ex2 As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex2, Nothing, "{77177536-E498-4C02-BDE5-0B4D751402A4}")
        End Try

        CV247SpashForm.Instance().ShowSplash("Validating local cache enable status...")
        Try
            ' This second key is opened read-only and disposed by Using. Caching is switched off
            ' only when LocalCacheEnabled is present and equals 0; a missing key or value leaves
            ' the current setting.
            Using lmKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ElvaRia\ElvaRia Home", False)
                If lmKey IsNot Nothing Then
                    Dim val As Object = lmKey.GetValue("LocalCacheEnabled")
                    If val IsNot Nothing AndAlso Convert.ToInt32(val) = 0 Then
                        LocalCacheEnabled = False
                    End If
                End If
            End Using
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{04E5CC95-F747-4487-89A0-7D345CFD6F23}")
        End Try

        If key IsNot Nothing Then
            key.Close()
        End If

        ' The form is pushed behind the splash while data loads, and it is brought to the front
        ' again after the splash is hidden below.
        Me.SendToBack()

        CV247SpashForm.Instance().ShowSplash("Connecting to database...")

        ' Both a missing connection and a failed open end the application; any message to the user
        ' is left to the Database methods.
        Dim database As New Database()

        Dim connection As System.Data.OleDb.OleDbConnection = database.GetConnection()

        If connection Is Nothing Then
            Application.Exit()
            Return
        End If

        If Not database.OpenWithCheck(connection) Then
            Application.Exit()
            Return
        End If

        CV247SpashForm.Instance().ShowSplash("Validating licensed videos...")

        ' The same data source is shared by the backup controller, the licence check, the counting
        ' and the grid refresh that follow.
        Dim ds = Me.GetService(Of DirectLibraryDataSource)()

        ActionExtension.TryToDo(Sub()
                                    [Module]._controller = New CvBackupController()
                                    ' The form itself is passed as the monitor, which is why
                                    ' MainForm implements IProgressMonitor.
                                    _controller.SetMonitor(Me, ds)
                                End Sub)

        CvRecordLicenceController.ValidateExpiredLicensedRecords(ds)

        CV247SpashForm.Instance().ShowSplash("Validating library collections...")

        CountVideos(ds)

        Me.Visible = True

        CV247SpashForm.Instance().ShowSplash("Loading user interface components...")

        ' The waiting message is shown from a separate task, so this thread does not wait for that
        ' call before it refreshes the grid.
        Task.Factory.StartNew(Sub()
                                  CV247SpashForm.Instance().ShowSplash("Please wait for data to populate...", 2000)
                              End Sub)

        ActionExtension.TryToDo(Sub()
                                    RefreshVideos(ds)
                                End Sub)

        CV247SpashForm.Instance().HideSplash()
        ' This is the same call the Select All button makes, and it runs once the grid has been
        ' filled.
        SelectAllDataGridViewItems(True)

        Me.dgvVideos.Focus()
        Me.BringToFront()
        Me.ResumeLayout()
        Application.DoEvents()

        StartProxyValidation()

        ' The count label is filled after the selection above, so it reflects the rows as they
        ' stand now.
        CV247Utility.Instance().UpdateComponentText(Me.lblVideoNumberToMergeValue, GetNumberOfVideosToConvert().ToString())

        ' Each bound video's ID is written to the general log; rows with no bound item are
        ' skipped.
        ForEach((From s As DataGridViewRow In dgvVideos.Rows), Sub(s As DataGridViewRow)
                                                                 If Not IsNothing(s.DataBoundItem) Then
                                                                     LoggerManager(Of GeneralLogger).RecordMessage(Nothing, "id: " & CType(s.DataBoundItem, CVVideoBinding).VideoObj.ID, "")
                                                                 End If
                                                             End Sub)
    End Sub

    Private Sub btnStartMerge_Click(sender As Object, e As EventArgs) Handles btnStartMerge.Click
        Try
            ' The backup reminder is shown once per run of the form. After a Yes,
            ' isWarningDisplayedToUsers stays True and later clicks go straight to starting; a No
            ' leaves everything unchanged.
            If (Not isWarningDisplayedToUsers) Then
                Dim result As MsgBoxResult = ShowMessageBox("Please use the ElvaRia Backup Utility to back up your videos before proceeding to concatenate chapters." + ControlChars.CrLf + ControlChars.Cr + "Do you want to continue to concatenate chapters?", MsgBoxStyle.YesNo, "ElvaRia Chapter Concatenator")

                If result = MsgBoxResult.No Then
                    Return
                End If

                isWarningDisplayedToUsers = True
            End If

            ' Clearing isStopped before signalling matters, because StartMergeNewVideo's Finally
            ' records failures and wakes the queue only while this flag is False.
            isStopped = False

            If Not IsNothing(_controlThread) Then
                ' A control thread blocked in WaitOne reports WaitSleepJoin, not Running, so the
                ' event is set in that case and the thread rescans the grid for the next eligible
                ' video.
                If _controlThread.ThreadState <> System.Threading.ThreadState.Running Then
                    _queueEvent.Set()
                End If
            End If

        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{4A6F5E89-B0B8-4C30-B8B9-EA23B9D6282B}")
        End Try
    End Sub

    Private Sub btnStopMerge_Click(sender As Object, e As EventArgs) Handles btnStopMerge.Click
        Try
            ' Setting isStopped first means any merge attempt that finishes afterwards neither
            ' marks its video as failed nor wakes the control thread, so the queue stays paused
            ' until start is clicked again.
            isStopped = True

            RaiseEvent EventUserAbortMerge(Me, Nothing)
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{4A6F5E89-B0B8-4C30-B8B9-EA23B9D6282B}")
        Finally
            ' Runs in Finally so the start control comes back even if raising the abort event
            ' throws.
            ShowStartMergeControl()
        End Try
    End Sub

    Private Sub RdButtonSelectNone_Click(sender As Object, e As EventArgs) Handles RdButtonSelectNone.Click
        SelectAllDataGridViewItems(False)
    End Sub

    Private Sub RdButtonSelectAll_Click(sender As Object, e As EventArgs) Handles RdButtonSelectAll.Click
        SelectAllDataGridViewItems(True)
    End Sub

    Public Sub dgvVideos_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dgvVideos.CurrentCellDirtyStateChanged
        ' Committing at once makes a checkbox click raise CellValueChanged immediately instead of
        ' only when the cell loses focus, which keeps each binding's Selected flag in step with
        ' the grid.
        If dgvVideos.IsCurrentCellDirty Then
            dgvVideos.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    Public Sub dgvVideos_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dgvVideos.CellValueChanged
        Try
            ' RowIndex -1 is the header row, which has no bound video. Whichever checkbox column
            ' changed, the value copied is read from that row's checkboxColumn cell.
            If (e.RowIndex >= 0) Then
                If TypeOf dgvVideos.Columns(e.ColumnIndex) Is DataGridViewCheckBoxColumn Then
                    Dim cbCell As DataGridViewCheckBoxCell = CType(dgvVideos.Rows(e.RowIndex).Cells("checkboxColumn"), DataGridViewCheckBoxCell)
                    Dim row As DataGridViewRow = CType(sender, DataGridView).Rows(e.RowIndex)
                    If Not IsNothing(row.DataBoundItem) Then
                        CType(row.DataBoundItem, CVVideoBinding).Selected = CType(cbCell.Value, Boolean)
                    End If
                End If
            End If
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

    Private Sub dgvVideos_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dgvVideos.CellClick
        Try
            ' Column 0 and the row header (-1) are ignored. Only rows whose video has an error
            ' react: Explorer opens the per-video transcode log when one was found, and the
            ' general log file otherwise.
            If (e.ColumnIndex > 0) Then
                If TypeOf dgvVideos.Columns(e.ColumnIndex) Is DataGridViewImageColumn Then
                    Dim imageCell As DataGridViewImageCell = CType(dgvVideos.Rows(e.RowIndex).Cells("iconColumn"), DataGridViewImageCell)
                    Dim row As DataGridViewRow = CType(sender, DataGridView).Rows(e.RowIndex)
                    If Not IsNothing(row.DataBoundItem) Then
                        If CType(row.DataBoundItem, CVVideoBinding).HasError Then
                            If CType(row.DataBoundItem, CVVideoBinding).FoundTranscodeLog Then
                                Process.Start("Explorer.exe", CType(row.DataBoundItem, CVVideoBinding).FullPathToTranscodeLog)
                            Else
                                Process.Start("Explorer.exe", LoggerManager(Of GeneralLogger).Logger.LogFilePath)
                            End If

                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when DataPath is missing or its subfolders or the temp folder cannot be
    ''' created. MainForm_Load exits the application on False.
    ''' </summary>
    Private Function CheckPath() As Boolean
        Try
            ' A missing folder and an exception while checking both return False. Only the missing
            ' folder shows a message; the exception is just logged.
            If Not Directory.Exists(DataPath) Then
                MessageBox.Show(Me, String.Format("ElvaRia data path could not be found at: {0}{1}{1}" + String.Format("{0} needs ElvaRia data path to continue. Please contact your system administrator for ElvaRia details.{{1}}{{1}}", "ElvaRia Chapter Concatenator") + "Please contact ElvaRia Support for further assistance.{1}{1}For more information please visit: http://{2}/support/", DataPath, vbCrLf, Resources.LocalWebSite), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{004C32FF-CDF1-4FE2-9E42-469CFB5B2F56}")
            Return False
        End Try

        Try
            ' DataPath always ends with a backslash, set in MainForm_Load, which is why the later
            ' entries append folder names directly.
            CvTempFileController.CreateDirectoryIfNotExists(DataPath + "\Resources\")
            CvTempFileController.CreateDirectoryIfNotExists(DataPath + "\Files\")
            CvTempFileController.CreateDirectoryIfNotExists(DataPath + "\CoverImages\")
            CvTempFileController.CreateDirectoryIfNotExists(DataPath + "\Subtitles")
            CvTempFileController.CreateDirectoryIfNotExists(DataPath + "Audio\")
            CvTempFileController.CreateDirectoryIfNotExists(DataPath + "Images\")
            CvTempFileController.CreateDirectoryIfNotExists(DataPath + "LearningObjects\")
        Catch ex As Exception
            MessageBox.Show(Me, String.Format("Error initialising ElvaRia data system. Error: -1051{0}{0}Please contact your system administrator.{0}{0}For more information please visit: http://{1}/support/", vbCrLf, Resources.LocalWebSite), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        Try
            ' The temp folder sits under the system temp path and is checked after the data
            ' folders. Each of the three stages fails with its own message and error number.
            CvTempFileController.CreateDirectoryIfNotExists(System.IO.Path.GetTempPath() & "ElvaRia\")
        Catch x As Exception
            MessageBox.Show(Me, String.Format("Error initialising {0} temporary data system. Error: -1050{0}{0}Please contact your system administrator.{1}{1}For more information please visit: http://{2}/support/", "ElvaRia Chapter Concatenator", vbCrLf, Resources.LocalWebSite), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        Return True
    End Function

    Protected Overridable Sub ControlThreadStart()
        ' Runs on _controlThread with one pass per signal of _queueEvent. Each pass queues at most
        ' one video, so merges run one after another, and the next pass starts only when a
        ' finished attempt or the start button sets the event.
        Try
            LoggerManager(Of GeneralLogger).RecordMessage(Nothing, "ControlThreadStart...", "")
            Do
                Thread.Sleep(100)
                Dim validVideo As CVVideoBinding = Nothing
                Dim counter As Integer = -1
                ' A row is eligible when it has a bound video and is selected. It must also be
                ' either ReadyForMerge or a MergeFailure whose failure count is below one. A video
                ' that fails in StartMergeNewVideo has its count raised from 0 to 1, so it is not
                ' picked again.
                Dim targetItem As DataGridViewRow = dgvVideos.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(p) Not IsNothing(p.DataBoundItem) AndAlso IsRowSelected(p) AndAlso (CType(p.DataBoundItem, CVVideoBinding).MergeStatus = MergeStates.ReadyForMerge OrElse (CType(p.DataBoundItem, CVVideoBinding).MergeStatus = MergeStates.MergeFailure AndAlso CType(p.DataBoundItem, CVVideoBinding).NumbreOfFailures < 1)))
                If Not IsNothing(targetItem) Then
                    validVideo = CType(targetItem.DataBoundItem, CVVideoBinding)
                    counter += 1
                    If Not IsNothing(validVideo) Then
                        ' The binding is captured by the lambda and passed to StartMergeNewVideo
                        ' on a worker thread, which leaves this loop free to wait.
                        ThreadFactory.QueueUserWorkItem(New WaitCallback(Sub() StartMergeNewVideo(validVideo)))
                    End If
                End If

                If IsNothing(targetItem) OrElse IsNothing(validVideo) Then
                    ' With no eligible row left, the start control is shown again, which marks the
                    ' end of the run for the user.
                    ShowStartMergeControl()
                End If

                LoggerManager(Of GeneralLogger).RecordMessage(Nothing, "Wait for next video...", "")
                ' Reset clears any earlier signal, so WaitOne blocks until a new Set arrives.
                _queueEvent.Reset()
                _queueEvent.WaitOne()
                LoggerManager(Of GeneralLogger).RecordMessage(Nothing, "Controller signalled.", "")
            Loop
        Catch x As Exception
            ' Any exception leaves the loop for good. The thread then ends and no further videos
            ' are queued.
            LoggerManager(Of GeneralLogger).RecordMessage(x, "", "")
        End Try
    End Sub

    Public Sub StartMergeNewVideo(ByRef item As CVVideoBinding)
        ' forceStop tells the Finally whether to skip its bookkeeping. It is False on every early
        ' return, so the video is marked failed and the control thread is woken unless the user
        ' stopped. It is True when the work goes on in the download handlers or when
        ' ExecuteVideoMergingProcess returns True.
        Dim forceStop As Boolean = False
        Try
            LoggerManager(Of GeneralLogger).RecordMessage(Nothing, "StartMergeNewVideo...", "")
            ShowStopMergeControl()

            If IsNothing(item) Then
                LoggerManager(Of GeneralLogger).RecordMessage(New NullReferenceException(), "Video to merge has null reference", "")
                forceStop = False
                Return
            End If

            LoggerManager(Of GeneralLogger).RecordMessage(Nothing, item.ToString(), "")

            'Step 1: Load unprocessed xml data file and extract chapter information 
            Dim pkg As ClkPackage = Nothing
            Dim adjacentChapterIds As List(Of String) = Nothing
            Dim selectedChapterIds As List(Of Integer) = Nothing
            pkg = LoadClkPackageData(item.VideoObj.ID)

            ' Licensed packages are refused before any chapter work, and the early return counts
            ' as a failure in the Finally.
            If Not (pkg Is Nothing) AndAlso pkg.LicensedByElvaRia Then
                UpdateMessage("Merging chapters is not permitted for the licenced videos.", Nothing)
                forceStop = False
                Return
            End If

            InitProgressbar(pkg.Title)

            selectedChapterIds = GetSelectedChapterIds(pkg)

            ' A video needs at least two selected chapters. With fewer, its row gets the
            ' exclamation icon in column 2, and the early return leads the Finally to mark it
            ' failed. A Nothing list skips this check.
            If (Not selectedChapterIds Is Nothing) AndAlso (selectedChapterIds.Count < 2) Then
                Dim chapterItem As CVVideoBinding = item
                chapterItem.errorIcon = My.Resources.Exclamation
                CV247Utility.Instance().UpdateDataGridViewCellItem(dgvVideos.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(c) c.DataBoundItem Is chapterItem).Cells(2), My.Resources.Exclamation)
                Threading.Thread.Sleep(1000)
                LoggerManager(Of GeneralLogger).RecordMessage(Nothing, String.Format("'{0}' has one chapter. Return.", pkg.Title), "")
                forceStop = False
                Return
            End If

            'Step 2: Validate pkg is safe to merge (i.e all selected chapters are selected by program users)
            LoggerManager(Of GeneralLogger).RecordMessage(Nothing, "Start merge.", "")
            adjacentChapterIds = New List(Of String)
            ' ValidateVideoChapters fills adjacentChapterIds and returns a code. 0 means the
            ' chapters come from the data repository, 4 means they come from the local cache or a
            ' download, and the listed cases abort with a message. Any other code reaches neither
            ' branch below, so the Finally records a failure.
            Dim errCode = ValidateVideoChapters(pkg, selectedChapterIds, adjacentChapterIds)

            Select Case errCode
                Case -1
                    UpdateMessage("Exception occurs while validating the video type of selected chapters", Nothing)
                    forceStop = False
                    Return
                Case 1
                    UpdateMessage("Only .wmv, .avi and .mp4 videos are supported for chapter merging.", Nothing)
                    forceStop = False
                    Return
                Case 2
                    UpdateMessage("Failed to merge chapters due to a mixture of .wmv, .avi and .mp4 files in this video.", Nothing)
                    forceStop = False
                    Return
                Case 3
                    UpdateMessage("Unable to retrieve the video information.", Nothing)
                    forceStop = False
                    Return
                Case 5
                    UpdateMessage("Missing chapter checksum. Video chapters merging operation is aborted.", Nothing)
                    forceStop = False
                    Return
                Case 6
                    UpdateMessage("The selected chapter(s) do not have consistent file status.", Nothing)
                    forceStop = False
                    Return
            End Select

            ' Even a usable code is not enough: merging needs at least two adjacent chapter IDs,
            ' so one or none ends the attempt.
            If adjacentChapterIds Is Nothing OrElse adjacentChapterIds.Count < 2 Then
                LoggerManager(Of GeneralLogger).RecordMessage(Nothing, "Warning: Chpater merging operation requires at least two adjacent chapters.", "{55A267F1-652B-448F-BEDD-1EC6FBE799C7}")
                forceStop = False
                Return
            End If

            If errCode = 0 Then
                UpdateMessage("Loading video(s) from video data repository...", Nothing)
                ' The merger's Boolean result becomes forceStop, so a True return skips the
                ' failure marking and the wake-up in the Finally.
                forceStop = ExecuteVideoMergingProcess(item, pkg, LoadSelectedChapters(adjacentChapterIds), selectedChapterIds)
            ElseIf errCode = 4 Then
                Dim localCacheFiles As List(Of String) = Nothing
                Dim videoMergerFolder As String = Nothing

                ' Cached and downloaded chapter files are kept under the common application data
                ' folder, in ElvaRia\VideoEditor.
                videoMergerFolder = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "ElvaRia\VideoEditor")

                localCacheFiles = GetChapterLocalCacheFiles(adjacentChapterIds)

                ' The cache is used only when every adjacent chapter has a file. With 3 chapters
                ' and 2 cached files, all the chapters are downloaded instead.
                If Not localCacheFiles Is Nothing AndAlso (localCacheFiles.Count = adjacentChapterIds.Count) Then
                    UpdateMessage("Loading video(s) from local cache repository...", Nothing)
                    forceStop = ExecuteVideoMergingProcess(item, pkg, LoadSelectedChaptersFromLocalCache(videoMergerFolder, localCacheFiles), selectedChapterIds)
                Else
                    UpdateMessage("One of chapters has missing cache file in local repository. Download from ElvaRia Online...", Nothing)

                    Dim fileList As List(Of String) = GetChapterFileDownloadLinks(pkg, adjacentChapterIds)

                    ' Downloading likewise needs a link for every adjacent chapter; otherwise the
                    ' attempt ends with a count of the missing links.
                    If Not fileList Is Nothing AndAlso fileList.Count = adjacentChapterIds.Count Then
                        Dim downloader As AsyncVideoDownloader
                        downloader = New AsyncVideoDownloader(item, pkg, fileList, selectedChapterIds, CurrentProxy, Me)
                        ' The download runs asynchronously. The merge continues in
                        ' HandleVideoDownloadCompleteForVideoMerging, and this method returns
                        ' without waiting for it. The download's handlers record a failure and
                        ' wake the control thread, so forceStop is set to skip the Finally's.
                        AddHandler downloader.DownloadError, AddressOf HandleVideoDownloadError
                        AddHandler downloader.DownloadCompleted, AddressOf HandleVideoDownloadCompleteForVideoMerging

                        'Download chapters to local cache repository.
                        UpdateMessage("Downloading video(s) from cloud...", Nothing)
                        downloader.StartDownloading(videoMergerFolder)
                        forceStop = True
                    Else
                        'Failed to retrieve chapter info for video downloading
                        Dim errMsg As String = Nothing

                        If fileList Is Nothing Then
                            errMsg = String.Format("There are {0} chapters missing online download link. The video merging operation is aborted.", adjacentChapterIds.Count)
                        Else
                            ' The count picks the wording: 4 chapters with 3 links gives 1 and the
                            ' singular sentence. A Nothing list reports every adjacent chapter as
                            ' missing.
                            Dim missingCount = adjacentChapterIds.Count - fileList.Count
                            If missingCount > 1 Then
                                errMsg = String.Format("There are {0} chapters missing online download link. The video merging operation is aborted.", missingCount)
                            Else
                                errMsg = String.Format("There is {0} chapter missing online download link. The video merging operation is aborted.", missingCount)
                            End If
                        End If

                        UpdateMessage(errMsg, Nothing)
                        forceStop = False
                        Return
                    End If
                End If
            End If
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{4A6F5E89-B0B8-4C30-B8B9-EA23B9D6282B}")
        Finally
            ' Skipped when forceStop is True, because the download handlers or a True merge result
            ' then handle the outcome.
            If Not forceStop Then
                Try
                    ' A stopped run records nothing against the video. Otherwise the failure count
                    ' goes up, and the row's column 2 cell gets the exclamation icon and a tooltip
                    ' pointing to the log.
                    If Not isStopped AndAlso Not IsNothing(item) Then
                        item.NumbreOfFailures += 1
                        item.MergeStatus = MergeStates.MergeFailure
                        Dim failedItem As CVVideoBinding = item
                        failedItem.errorIcon = My.Resources.Exclamation

                        Dim failedRow As DataGridViewRow = dgvVideos.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(p) CType(p.DataBoundItem, CVVideoBinding).Equals(failedItem))
                        Dim cell As DataGridViewCell = If(failedRow Is Nothing, Nothing, failedRow.Cells(2))
                        If Not IsNothing(cell) Then
                            CV247Utility.Instance().UpdateDataGridViewCellItem(cell, My.Resources.Exclamation)
                            CV247Utility.Instance().UpdateDataGridViewCellItemTooltip(cell, "Click to open the conversion log file.")
                        End If
                    End If

                    ' Waking the control thread here is what moves the queue on to the next video.
                    ' After a stop the event is left unset and only the abort message is shown.
                    If Not isStopped Then
                        _queueEvent.Set()
                    Else
                        UpdateMessage("Video chapter merging process is aborted.", Nothing)
                    End If
                Catch ex As Exception
                    LogException(ex)
                End Try
            End If
        End Try
    End Sub

End Class
