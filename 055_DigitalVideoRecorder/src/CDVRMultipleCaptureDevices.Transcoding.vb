' Runs the queued compression of DVR recordings and passes the results on, along with a few form
' helpers. OptimiseVideo takes a list of queue items. For each one it resolves the source file and
' turns the stored split points and chapter flags into a ConversionContext. It then runs a
' converter whose progress monitors are wired to the form, rewrites subtitle sidecars, and either
' imports the output into the library (external video) or moves it to the shared folder.
' autoChapterEdit writes a .add XML file whose pipe-separated SplitPoints, SplitRefTimePoints,
' RequiredChapters and ChapterNames fields match those OptimiseVideo reads from each item. The
' form fields convertMessage, AbortAllConversion and converter carry state between the loop, its
' Finally blocks and the status label click handler.
#Region "Imports Statements"

Imports System.Diagnostics.CodeAnalysis
Imports CaptureAndConvert
Imports CaptureAndConvert.DirectShowSupport
Imports CaptureAndConvert.ElvaRiaEditPlayer
Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.ServiceContainer
Imports System.Windows.Forms
Imports System.Threading
Imports System.Management
Imports System.ServiceProcess
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.ComponentModel.Component
Imports System.Net.IPAddress
Imports CaptureAndConvert.Utilities
Imports System.Linq
Imports System.Xml.Linq
Imports ElvaRia.DVDRIP.Base
Imports ElvaRia.Components.MediaEditor.VideoConversion
Imports ElvaRia.Upload.Components
Imports ElvaRia.Upload.Components.Drivers
Imports ElvaRia.Base
Imports ElvaRia.CvControls
Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.Components.CommonFolder
Imports ElvaRia.Components.Configuration
Imports ElvaRia.LiveCaptionSync
Imports OBLETRA.Utility
Imports ElvaRia.Components.DVRUtility

#End Region

Partial Public Class CDVRMultipleCaptureDevices
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The parameter is typed Object and cast here; it must be an IList(Of TunerOptimiseItem).
    ''' Items are processed one at a time in list order. A failure in one item is logged and shown
    ''' on that item, and the loop moves on. AbortAllConversion, or a converter abort while it is
    ''' set, ends the loop. The outer Finally clears the list, resets the abort flag, raises
    ''' CompressionComplete and lets CloseDVR close the form if an exit was requested.
    ''' </summary>
    Private Sub OptimiseVideo(ByVal optiomiseItem As Object)
        Dim ImportFileProcessedCount As Integer
        Dim itemsToOptimise As IList(Of TunerOptimiseItem) = CType(optiomiseItem, IList(Of TunerOptimiseItem))

        Dim convertedFiles As New List(Of String)

        Try
            ' An empty list returns here, but the outer Finally still runs, so CompressionComplete
            ' is still raised and the abort flag is reset.
            If IsNothing(itemsToOptimise) OrElse itemsToOptimise.Count = 0 Then
                Return
            End If

            ' Only external-video imports get a separate top-most progress window; it joins each
            ' conversion's progress monitors and is closed after the loop.
            Dim progressForm As VideoSplitProgressForm = Nothing
            If IsExternalVideo Then
                progressForm = New VideoSplitProgressForm("Compressing Video")
                progressForm.TopMost = True
                progressForm.Show()
            End If

            For Each item As TunerOptimiseItem In itemsToOptimise
                Dim oriFile As String = Nothing
                Dim transitFile As String = Nothing
                Dim added As Boolean = False
                ' convertedFiles belongs to the current item: the per-item Finally deletes exactly
                ' these outputs when the item was not added, so entries from the previous item
                ' must not remain.
                convertedFiles.Clear()
                Try
                    LnLog(String.Format("Transcode {0}...", item.Item.Filename))
                    ' Checked before each item, so a cancel-all stops before the next file starts
                    ' and the rest of the list is left unprocessed.
                    If AbortAllConversion Then
                        Log("Conversion is cancelled by user.")
                        Exit For
                    End If
                    ' Reset per item, so the status label click only ever shows the error of the
                    ' latest item.
                    convertMessage = ""
                    If (item.Aborted) Then
                        Log("Aborted transcoding: " & item.Item.Filename)
                        UpdateOptimiseItemStatus(item, "", True)
                        Continue For
                    End If
                    OBLETRA.Utility.CV247Utility.Instance().UpdateListViewUnselectAll(Me.step3ListView)
                    Dim optimiseLVI As ListViewItem = GetStep3LVI(item)
                    If IsNothing(optimiseLVI) Then
                        Log("Cannot find listviewitem! abort conversion: " & item.ToString)
                        Continue For
                    End If

                    ' Highlights the item being worked on; the per-item Finally restores the
                    ' alternating back colour if the item is not added.
                    OBLETRA.Utility.CV247Utility.Instance().UpdateListViewItemBackgroundColor(Me.step3ListView, optimiseLVI, OBLETRA.Utility.CV247Utility.Instance().GetDVRBackColorListViewHighlight(), True)
                    UpdateOptimiseItemStatus(item, "", False)
                    UpdateComponentText_OptimiseButton()
                    SetListViewContextMenu(Me.step3ListView, optimiseContextMenuAbortConversion, False)

                    Dim xmlTitle As String = ""
                    Dim xmlFilename As String = ""
                    Dim xmlSplitPoints As String = ""
                    Dim xmlSplitRefTimePoints As String = ""
                    Dim xmlRequiredChapters As String = ""
                    Dim xmlChapterNames() As String = Nothing
                    Dim xmlChapterThumbnails() As String = Nothing

                    xmlTitle = item.Item.Title
                    xmlFilename = item.Item.Filename
                    xmlSplitPoints = item.Item.SplitPoints

                    Try
                        xmlSplitRefTimePoints = item.Item.SplitRefTimePoints
                    Catch ex As Exception
                        xmlSplitRefTimePoints = ""
                    End Try

                    ' One extra enabled flag is appended after the stored flags; see the worked
                    ' example at the split-point loop.
                    xmlRequiredChapters = item.Item.RequiredChapters & "|1"

                    ' Left Nothing when the item has no chapter names, and passed on as is to the
                    ' import or the move.
                    If item.Item.ChapterNames IsNot Nothing Then xmlChapterNames = item.Item.ChapterNames.Split("|"c)

                    Dim testFile As String = xmlFilename
                    ' For tuner recordings the stored Filename is a bare name; its second
                    ' character is converted to a Byte and selects the tuner capture directory, so
                    ' a name whose second character is "2" is looked up in
                    ' GetTunerCaptureDiretory(2). External files already carry a full path.
                    If Not Me.IsExternalVideo _
                        AndAlso Not item.Item.IsExternalFile() Then
                        Dim dskNum As Byte = xmlFilename.Substring(1, 1)
                        testFile = IO.Path.Combine(DirectShowUtils.Instance().GetTunerCaptureDiretory(dskNum).FullName, xmlFilename)
                    End If
                    ' oriFile and transitFile start out equal; they differ only after the rename
                    ' below, and the per-item Finally moves transitFile back to oriFile whenever
                    ' they differ.
                    oriFile = testFile
                    transitFile = testFile

                    ' The recording is renamed in place to a DVR_ prefixed name while it is
                    ' converted, so the converter reads the DVR_ file. If a DVR_ file already
                    ' exists or the original is gone, no move happens, but the DVR_ path is still
                    ' used from here on.
                    If Not Me.IsExternalVideo _
                        AndAlso Not item.Item.IsExternalFile() Then
                        'need to rename file if necessary (after compress)
                        Dim fiOriginal As New IO.FileInfo(testFile)
                        Dim dskNum As Byte = xmlFilename.Substring(1, 1)
                        Dim tsDir As String = DirectShowUtils.Instance().GetTunerCaptureDiretory(dskNum).FullName
                        Dim fiNew As New IO.FileInfo(Path.Combine(tsDir, "DVR_" & fiOriginal.Name))
                        If Not fiNew.Exists _
                            AndAlso fiOriginal.Exists Then
                            fiOriginal.MoveTo(fiNew.FullName)
                        End If
                        testFile = fiNew.FullName
                        transitFile = testFile
                    End If

                    ' A missing source sets convertMessage for the status label click and skips to
                    ' the next item; the per-item Finally still runs.
                    If Not IO.File.Exists(testFile) Then
                        convertMessage = "ElvaRia Digital Video Recorder could not import video file into the ElvaRia Publisher." & vbCrLf & vbCrLf & _
                            "Unable to locate the following video file: " & testFile & vbCrLf & vbCrLf & _
                            "If this file has been deleted, please remove this recording from the ElvaRia Digital Video Recorder."
                        Log("Could not find: " & testFile)
                        UpdateComponentText(Me.optimisationStatusLabel, "An error has occurred during the compression process. Click for more info")
                        UpdateOptimiseItemStatus(item, convertMessage, False)
                        Continue For
                    End If

                    '################### Compress Start #####################################################
                    Dim splitPoints() As String = xmlSplitPoints.Split("|"c)
                    Dim splitRefTimePoints() As String = xmlSplitRefTimePoints.Split("|"c)
                    Dim requiredChapters() As String = xmlRequiredChapters.Split("|"c)
                    ' A non-empty SplitRefTimePoints sets UseFrame to False and makes the time
                    ' values the split points; otherwise UseFrame stays True and the SplitPoints
                    ' values are passed instead.
                    Dim useFrame As Boolean = True
                    If xmlSplitRefTimePoints.Length > 0 Then useFrame = False

                    Dim chapterStartTimes As New List(Of Long)
                    Dim chapterEndTimes As New List(Of Long)
                    Dim chapterEnabledFlags As New List(Of Boolean)
                    ' Only interior boundaries become split points: index 0 and the last entry are
                    ' skipped, and one enabled flag is read per chapter. Example from
                    ' autoChapterEdit, with a 150-second video and 1-minute chapters: SplitPoints
                    ' "1|2|3|4", SplitRefTimePoints "0|600000000|1200000000|1500000000",
                    ' RequiredChapters "1|1|1" plus "|1". The loop runs for i = 0 to 2 and gives
                    ' starts {2, 3}, three True flags and ends {600000000, 1200000000}: two cut
                    ' points and three enabled segments. A non-numeric or missing entry throws,
                    ' and the item's Catch handles it.
                    For i As Integer = 0 To splitPoints.Length - 2
                        If i > 0 Then chapterStartTimes.Add(CType(splitPoints(i), Long))
                        If CType(requiredChapters(i), Integer) = 1 Then
                            chapterEnabledFlags.Add(True)
                        Else
                            chapterEnabledFlags.Add(False)
                        End If
                    Next
                    If useFrame = False Then
                        For i As Integer = 0 To splitRefTimePoints.Length - 2
                            If i > 0 Then chapterEndTimes.Add(CType(splitRefTimePoints(i), Long))
                        Next
                    End If

                    ' The bar starts at 0 for each item and is set to 100 once the conversion
                    ' finishes without abort.
                    OBLETRA.Utility.CV247Utility.Instance().UpdateFormProgressBarValue(Me.optimiseProgressBar, 0)
                    UpdateComponentText(Me.optimisationStatusLabel, "Transcoding '" & xmlTitle & "' ...")

                    Dim _changed() As Boolean
                    Dim starts() As Long = chapterStartTimes.ToArray
                    Dim ends() As Long = chapterEndTimes.ToArray
                    Dim initialEnds() As Long = CType(ends.Clone, Long())
                    _changed = chapterEnabledFlags.ToArray
                    ' SplitPoints receives ends when time points exist, else starts.
                    ' EnabledSegments holds one flag per segment, so it is one longer than the
                    ' split point array.
                    Dim s As ConversionStrategy = ConversionStrategy.CompressChapters
                    Dim convContext As New ConversionContext() With {.Strategy = s, .ApplicationSource = ApplicationSource.DVRPublisher, .SourceFileNames = New String() {testFile}, .UseFrame = useFrame, .SplitPoints = If(useFrame = False, ends, starts), .EnabledSegments = _changed}
                    ' Outputs and the index are both written to the DVR capture folder.
                    convContext.TargetDirectory = GetDVRCaptureFolder()
                    convContext.IndexPath = GetDVRCaptureFolder()

                    ' The converter gets its inputs through this container: the context, a message
                    ' service bound to this form, a status service that writes "text..." into the
                    ' status label, and the composite progress monitor registered further down.
                    Dim conversionServices As New ServiceContainer()

                    conversionServices.AddService(GetType(ConversionContext), convContext)
                    conversionServices.AddService(GetType(IMessageService), New MessageService(Me))
                    conversionServices.AddService(GetType(IStatusBarService), New LabelStatusBarService(Me.optimisationStatusLabel) With {.MessageFormat = "{0}..."})

                    Dim progressMonitor As New ProgressBarMonitor(Me.optimiseProgressBar)
                    Dim timeEvaluator As New ProgressTimeEvaluator

                    ' Progress fans out to the progress bar and to the time evaluator, whose
                    ' Changed event drives ConversionTimeChanged; for external video the progress
                    ' window is added as a third monitor.
                    Dim containerMonitor As New ProgressMonitorContainer()
                    containerMonitor.AddMoniter(progressMonitor)
                    containerMonitor.AddMoniter(timeEvaluator)
                    AddHandler timeEvaluator.Changed, AddressOf ConversionTimeChanged
                    ' converter is a form field rather than a local; the per-item Finally reads
                    ' its Aborted flag and then disposes it.
                    converter = VideoConverterFactory.CreateConverter(convContext)
                    Try
                        ' The time labels belong to the form, so they are changed through
                        ' UIThreadInvoke rather than directly.
                        OBLETRA.Utility.CV247Utility.Instance().UIThreadInvoke(Me, New Action(AddressOf ShowTimeLabel))

                        If Not IsNothing(progressForm) Then
                            progressForm.UpdateMessage(String.Format("Transcoding {0}...", xmlTitle))
                            containerMonitor.AddMoniter(progressForm)
                        End If
                        timeEvaluator.Start()
                    Catch ex As Exception
                        conversionServices.RemoveService(GetType(IProgressMonitor))
                    End Try

                    ' Registered only now, after the optional progress window has joined the
                    ' container.
                    conversionServices.AddService(GetType(IProgressMonitor), containerMonitor)
                    ' Outputs are recorded right after Run, so the per-item Finally can delete
                    ' them if the item is aborted or fails later.
                    converter.Run(conversionServices)
                    convertedFiles.AddRange(converter.OutputFileNames)

                    ' A converter abort either ends the whole batch when AbortAllConversion is
                    ' set, or is reported as a failure of this item only. Both paths leave added
                    ' False, so the Finally deletes the outputs.
                    If converter.Aborted Then
                        UpdateOptimiseItemStatus(item, "", True)
                        Log("conversion aborted on " & item.Item.ToString)
                        item.Aborted = True
                        If AbortAllConversion Then
                            UpdateOptimiseItemStatus(item, "Transcoding '" & xmlTitle & "' was cancelled by the user.", item.Aborted)
                            UpdateComponentText(Me.optimisationStatusLabel, "Transcoding '" & xmlTitle & "' has been cancelled")
                            Exit For
                        Else
                            UpdateOptimiseItemStatus(item, "Transcoding '" & xmlTitle & "' failed unexpectedly.Please make sure that the media file is not corrupted or missing.", item.Aborted)
                            UpdateComponentText(Me.optimisationStatusLabel, "Transcoding '" & xmlTitle & "' failed.")
                            Continue For
                        End If
                    End If

                    OBLETRA.Utility.CV247Utility.Instance().UpdateFormProgressBarValue(Me.optimiseProgressBar, 100)
                    UpdateComponentText(Me.optimisationStatusLabel, "Adding '" & xmlTitle & "' to Publisher")

                    'do subtitle
                    Dim subtitleFiles As New List(Of String)
                    ' Each output's .srt sidecar of the same name is rewritten by
                    ' LiveCaptionService.SyncAndCompress into a temporary name__1.srt, which then
                    ' replaces the original: out.srt goes through out__1.srt and back to out.srt.
                    ' Empty sidecars are deleted instead. A failure on one file is logged and
                    ' stops neither the other files nor the item.
                    For Each convertedFile In convertedFiles
                        Try
                            Dim oriSrt As New IO.FileInfo(IO.Path.ChangeExtension(IO.Path.GetFullPath(convertedFile), "srt"))
                            If oriSrt.Exists Then
                                Log("Splitting SRT file " & oriSrt.Name)
                                If oriSrt.Length > 0 Then
                                    Dim newSrt As IO.FileInfo = New IO.FileInfo(Path.Combine(oriSrt.DirectoryName, IO.Path.GetFileNameWithoutExtension(oriSrt.FullName) & "__1.srt"))
                                    LiveCaptionService.SyncAndCompress(oriSrt.FullName). _
                                        Write(newSrt.FullName)
                                    oriSrt.Delete()
                                    newSrt.CopyTo(oriSrt.FullName, True)
                                    newSrt.Delete()
                                    subtitleFiles.Add(oriSrt.FullName)
                                Else
                                    oriSrt.Delete()
                                End If
                            End If
                        Catch ex As Exception
                            LogException(ex)
                        End Try
                    Next

                    ' The rewritten subtitle paths go into the chapter-thumbnail argument of
                    ' MoveToSharedFolder; the external-video import does not receive them.
                    xmlChapterThumbnails = subtitleFiles.ToArray

                    Application.DoEvents()
                    Thread.Sleep(1000)
                    'move to library
                    If Me.IsExternalVideo Then
                        Dim newTitle As String = xmlTitle
                        Dim mpCode As String = ""
                        Dim targetLecture As New SplitObjectForMultipleCaptureDevices(newTitle, _
                                                                                      categoryID, _
                                                                                      DataPath, _
                                                                                      DatabasePath, _
                                                                                      xmlFilename, _
                                                                                      converter.OutputFileNames.ToArray, _
                                                                                      xmlChapterNames, _
                                                                                      mpCode)
                        ' ImportVideo's result only decides whether the tree view is refreshed;
                        ' refresh errors are ignored, and the step-2 entry is removed either way.
                        If targetLecture.ImportVideo(ImportFileProcessedCount) Then
                            Try
                                Me.base.DVRRefreshTreeViewAt(categoryID)
                            Catch ex As Exception
                            End Try
                        End If
                        Dim step2LVI As ListViewItem = GetStep2LVI(item)
                        Me.RemoveStep2Item(step2LVI.Tag, True, True)
                    Else
                        MoveToSharedFolder(converter.OutputFileNames.ToArray, xmlChapterNames, xmlChapterThumbnails, item.TargetObjectType, item.Item)
                        Me.RemoveStep3Item(GetStep3LVI(item), True)
                    End If

                    '################### Import Video end  #####################################################
                    added = True
                    ' added is now True, so the Finally keeps the outputs and leaves the item's
                    ' colour alone; free-space figures are refreshed after each successful item.
                    UpdateServerSpace()
                    UpdateLocalSpace()
                    UpdateComponentText(Me.optimisationStatusLabel, "'" & xmlTitle & "' has been added to the Library. Ready ...")
                    If Not IsNothing(progressForm) Then
                        progressForm.UpdateProgress(100, "ElvaRia", "Uploading Video to Server")
                    End If
                Catch threadEx As Threading.ThreadAbortException
                    LogException(threadEx)
                Catch ex As Exception
                    ' Any other failure is signalled with three beeps. It is stored in
                    ' convertMessage for the status label click, shown on the item and raised
                    ' through OnTranscodeVideoError, and the loop continues with the next item.
                    Beep()
                    Thread.Sleep(200)
                    Beep()
                    Thread.Sleep(200)
                    Beep()
                    convertMessage = "ElvaRia Digital Video Recorder could not import video file into the ElvaRia Library." & vbCrLf & vbCrLf & _
                            ex.Message
                    Log("Encountered an exception to transcode " & item.Item.ID & vbCrLf & ex.ToString)
                    UpdateComponentText(Me.optimisationStatusLabel, "An error has occurred during the compression process. Click for more info")
                    UpdateOptimiseItemStatus(item, convertMessage, False)
                    RaiseEvent OnTranscodeVideoError(ex.Message)
                Finally
                    Try
                        ' Read before DisposeConverter releases the converter; a missing converter
                        ' counts as aborted.
                        Dim convertAborted As Boolean = IsNothing(converter) OrElse converter.Aborted

                        DisposeConverter()

                        ' Undoes the DVR_ rename made before the conversion.
                        If Not IsNothing(oriFile) AndAlso Not IsNothing(transitFile) AndAlso _
                            Not oriFile.Equals(transitFile) Then
                            Try
                                IO.File.Move(transitFile, oriFile)
                            Catch ex As Exception
                                LogException(ex)
                            End Try
                        End If

                        ' The time labels are hidden only when no progress window is in use and
                        ' the form is not closing.
                        If Not _isClosingDVR AndAlso IsNothing(progressForm) Then
                            Try
                                OBLETRA.Utility.CV247Utility.Instance().UIThreadInvoke(Me, New Action(AddressOf HideTimeLabel))
                            Catch ex As Exception
                                LogException(ex)
                            End Try
                        End If
                        '#### to revert back the graphics ####
                        If added = False Then
                            Dim optimiseLVI As ListViewItem = GetStep3LVI(item)
                            If Not IsNothing(optimiseLVI) Then
                                Dim originalBackColor As Color = GetDVRListAlternativeBackColor(Me.step3ListView, optimiseLVI)
                                OBLETRA.Utility.CV247Utility.Instance().UpdateListViewItemBackgroundColor(Me.step3ListView, optimiseLVI, originalBackColor, False)
                            End If
                        End If
                        ' For items not added, each output and its .srt, .sub and .idx sidecars
                        ' are deleted, so a failed conversion leaves no partial outputs behind.
                        For Each convertedFile In convertedFiles
                            If added = False Then
                                Dim tmpFile As New IO.FileInfo(convertedFile)
                                If tmpFile.Exists Then
                                    tmpFile.Delete()
                                End If

                                Dim tmpSrt As New IO.FileInfo(IO.Path.ChangeExtension(convertedFile, ".srt"))
                                If tmpSrt.Exists Then
                                    tmpSrt.Delete()
                                End If
                                Dim tmpsub As New IO.FileInfo(IO.Path.ChangeExtension(convertedFile, ".sub"))
                                If tmpsub.Exists Then
                                    tmpsub.Delete()
                                End If
                                Dim tmpidx As New IO.FileInfo(IO.Path.ChangeExtension(convertedFile, ".idx"))
                                If tmpidx.Exists Then
                                    tmpidx.Delete()
                                End If
                            End If
                        Next
                        ' A 2-second pause follows each item that had a converter and was not
                        ' aborted.
                        If Not convertAborted Then
                            Thread.Sleep(2000)
                        End If
                    Catch ex As Exception
                        LogException(ex)
                    End Try
                End Try
            Next
            If Not IsNothing(progressForm) Then
                progressForm.Close()
                progressForm = Nothing
            End If
        Catch threadEx As Threading.ThreadAbortException
        Catch ex As Exception
            Log("Encountered an exception in OptimiseVideo." & vbCrLf & ex.ToString)
            convertMessage = "ElvaRia Digital Video Recorder could not import video file into the ElvaRia Library." & vbCrLf & vbCrLf & _
                    ex.Message
            OBLETRA.Utility.CV247Utility.Instance().UpdateFormProgressBarValue(Me.optimiseProgressBar, 0)
            UpdateComponentText(Me.optimisationStatusLabel, "An error has occurred during the compression process. Click for more info")
            RaiseEvent OnTranscodeVideoError(ex.Message)
        Finally
            ' Runs on every exit path, including an empty list. It restores the normal context
            ' menu and the optimise button text, clears th, and resets AbortAllConversion so the
            ' next batch starts uncancelled.
            itemsToOptimise.Clear()
            SetListViewContextMenu(Me.step3ListView, optimiseContextMenu, False)
            th = Nothing
            UpdateComponentText_OptimiseButton()
            AbortAllConversion = False
            RaiseEvent CompressionComplete()
            LogLn("OptimiseVideo DONE.")

            ' The form closes only when ExitDVR is set; CloseDVR handles moving to the UI thread.
            CloseDVR()
        End Try
    End Sub

#Region "Supplemental Methods"

    ''' <summary>
    ''' Can be called from any thread: off the UI thread it queues itself with BeginInvoke and
    ''' returns at once, so the caller does not wait for the form to close.
    ''' </summary>
    Private Sub CloseDVR()
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf CloseDVR))
            Return
        End If
        If ExitDVR Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Called through UIThreadInvoke at the start of each conversion; the remaining-time value is
    ''' reset to 00:00:00 before any progress is reported.
    ''' </summary>
    Private Sub ShowTimeLabel()
        Me.encodingTimeRemainingValueLabel.Text = "00:00:00"
        Me.encodingTimeRemainingValueLabel.Visible = True
        Me.encodingTimeRemainingLabel.Visible = True
    End Sub

    ''' <summary>
    ''' Counterpart of ShowTimeLabel, called from OptimiseVideo's per-item Finally.
    ''' </summary>
    Private Sub HideTimeLabel()
        Me.encodingTimeRemainingValueLabel.Visible = False
        Me.encodingTimeRemainingLabel.Visible = False
    End Sub

    ''' <summary>
    ''' Drops the extension and one trailing -number from the file name and keeps the directory:
    ''' C:\cap\rec-3.mp4 gives C:\cap\rec, while C:\cap\rec-a.mp4 gives C:\cap\rec-a. Only the last
    ''' -digits group goes, so rec-2-3 becomes rec-2.
    ''' </summary>
    Private Function ExactFilePrefix(ByVal filename As String) As String
        Dim dirName As String = Path.GetDirectoryName(filename)
        Dim file As String = Path.GetFileNameWithoutExtension(filename)
        Dim reg As New Regex("\-\d+$")
        Dim m As Match = reg.Match(file)
        If m.Success Then
            file = file.Remove(m.Index, m.Length)
        End If
        Return dirName & "\" & file
    End Function


    ''' <summary>
    ''' Shows a hand cursor over the settings link; the leave handler restores the default.
    ''' </summary>
    Private Sub VideoSettingsLinkLabel_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles VideoSettingsLinkLabel.MouseEnter
        Me.Cursor = Cursors.Hand
    End Sub

    Private Sub VideoSettingsLinkLabel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles VideoSettingsLinkLabel.MouseLeave
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Free space for the data path. It is read locally when this instance is the local manager;
    ''' otherwise the server is asked over SyncSocket and the reply string is parsed as a UInt64. An
    ''' empty reply, a non-numeric reply or any exception all give 0, so 0 cannot be told apart from
    ''' a full disk.
    ''' </summary>
    Public Function GetDiskSpaceOnServer() As ULong
        Dim ret As ULong = 0
        Try
            If Me.isLocalManager Then
                Return CV247Utility.Instance().GetHardDriveFreeSpace(DataPath)
            Else
                Dim s As New SyncSocket(serverIP, Me.DataPath)
                Dim result As String = s.StartConnection20()
                If Not String.IsNullOrEmpty(result) Then
                    ret = Convert.ToUInt64(result)
                End If
                Return ret
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' path stays empty if GetDVRCaptureFolder itself fails, so the message then shows no
    ''' directory.
    ''' </summary>
    Private Sub localDiskSpaceLabel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles localDiskSpaceLabel.Click
        Dim path As String = String.Empty
        Try
            path = GetDVRCaptureFolder()
            System.Diagnostics.Process.Start("explorer.exe", path)
        Catch ex As Exception
            MsgBox("The following directory could not be located:" & vbCrLf & vbCrLf & path, _
                   MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
        End Try
    End Sub

    ''' <summary>
    ''' Builds fixed-length chapters for one recording and writes them as a .add queue file in the
    ''' DVR capture folder. The duration comes from opening the file in a CVEditPlayer. If that
    ''' fails, the error is logged and duration stays 0, which gives a single chapter with split
    ''' points 0 and 0.
    ''' </summary>
    Private Sub autoChapterEdit(ByVal item As TunerScheduleItem, ByVal chapterDurationMinutes As Integer)
        Dim strf As String = String.Empty
        Dim duration As Double = 0D
        Try
            ' External items use OutputFile as the full path; tuner recordings are looked up
            ' under their name in the tuner's capture directory.
            strf = If(item.m_tuner.IsExternalItem(), item.m_tuner.OutputFile, Path.Combine(DirectShowUtils.Instance().GetTunerCaptureDiretory(item.tunerFriendlyID).FullName, item.m_tuner.OutputFile))
            Logger.AddLogFile(_logWriter)
            ' The player is given the handle of a panel that is never shown as its owner; the
            ' Finally disposes both the player and the panel whether or not opening succeeds.
            Dim player As New CVEditPlayer(strf, False, ApplicationSource.DVRPublisher)
            Dim p As New System.Windows.Forms.Panel()
            Try
                player.Owner = p.Handle.ToInt32()
                p.Size = New System.Drawing.Size(424, 296)
                player.Open(strf)
                player.Play()
                duration = player.Duration
            Finally
                player.Dispose()
                p.Dispose()
            End Try
        Catch ex As Exception
            LogException(ex)
        End Try
        Dim timeCount As Double = 0
        ' Boundaries are placed every segmentsLength seconds and converted to 100-nanosecond units
        ' (×10,000,000). The last boundary is the exact duration, so the final chapter may be
        ' shorter. A 150-second video with 1-minute chapters gives 0, 600000000, 1200000000 and
        ' 1500000000.
        Dim segmentsLength As Integer = 60 * chapterDurationMinutes
        Dim splitPoints As New ArrayList

        splitPoints.Add(0)
        Dim splitPointInNanoSeconds As Long
        While True
            timeCount = timeCount + segmentsLength
            If timeCount >= duration Then
                splitPointInNanoSeconds = CType(duration * 10000000, Long)
                splitPoints.Add(splitPointInNanoSeconds)
                Exit While
            Else
                splitPointInNanoSeconds = CType(timeCount * 10000000, Long)
                splitPoints.Add(splitPointInNanoSeconds)
            End If
        End While
        Dim tmpSplitPoints As String = ""
        Dim tmpSplitRefTimePoints As String = ""
        Dim tmpRequiredChapters As String = ""
        Try
            ' Builds three parallel strings: SplitPoints holds 1-based indices ("1|2|3|4"),
            ' SplitRefTimePoints the time values, and RequiredChapters one "1" per boundary.
            For i As Integer = 0 To splitPoints.Count - 1
                tmpSplitPoints &= (i + 1).ToString() & "|"
                tmpSplitRefTimePoints &= splitPoints(i).ToString() & "|"
                tmpRequiredChapters &= "1|"
            Next
            tmpSplitPoints = tmpSplitPoints.Remove(tmpSplitPoints.Length - 1, 1)
            tmpSplitRefTimePoints = tmpSplitRefTimePoints.Remove(tmpSplitRefTimePoints.Length - 1, 1)
            ' Removing the last three characters drops the trailing "|" and one "1|", leaving one
            ' flag per chapter rather than per boundary: "1|1|1|1|" becomes "1|1|1".
            tmpRequiredChapters = tmpRequiredChapters.Remove(tmpRequiredChapters.Length - 3, 3)

            Dim chapterName As String = String.Empty

            ' One name per flag, so three chapters give "Chapter 1|Chapter 2|Chapter 3".
            For i As Integer = 0 To tmpRequiredChapters.Split("|"c).Count - 1
                chapterName = chapterName + "Chapter " + (i + 1).ToString()
                If i < tmpRequiredChapters.Split("|"c).Count - 1 Then chapterName = chapterName + "|"
            Next

            Dim fileSuffix As String = ".add"
            Dim comparer As SimpleIntComparer = New SimpleIntComparer()

            ' Picks a .add name not yet used in the capture folder. It uses rec.add if that is
            ' free, else rec(1).add when no rec(... file exists, else one more than the number in
            ' the last match after sorting. With rec(1).add and rec(2).add present, the result is
            ' rec(3).
            Dim suffix As String = System.IO.Path.GetFileNameWithoutExtension(strf)
            Dim captureDir As String = GetDVRCaptureFolder()
            If Not IO.File.Exists(Path.Combine(captureDir, suffix & fileSuffix)) Then
                suffix = Path.Combine(captureDir, suffix & fileSuffix)
            Else
                Dim duplicateAdds As String() = IO.Directory.GetFiles(captureDir, suffix & "(*" & fileSuffix)
                If duplicateAdds.Length = 0 Then
                    suffix = Path.Combine(captureDir, suffix & "(" & 1.ToString & ")" & fileSuffix)
                Else
                    Array.Sort(duplicateAdds, comparer)
                    Dim lastItem As String = duplicateAdds(duplicateAdds.Length - 1)
                    Dim start As Integer = lastItem.LastIndexOf("(")
                    Dim [end] As Integer = lastItem.LastIndexOf(")")
                    lastItem = lastItem.Substring(start + 1, [end] - start - 1)
                    ' Another video's name such as "rec(Late)" matches too; its text counts as 0,
                    ' as the comparer sorts it before every numbered name.
                    Dim lastNumber As Integer
                    Integer.TryParse(lastItem, lastNumber)
                    suffix = Path.Combine(captureDir, suffix & "(" & (lastNumber + 1).ToString & ")" & fileSuffix)
                End If
            End If
            ' Only the base name, such as rec(3), is kept; it becomes the queue item's ID and the
            ' name of the .add file written below.
            suffix = Path.GetFileNameWithoutExtension(suffix)

            Dim fi As New FileInfo(strf)
            ' Tuner recordings store only their OutputFile name, matching how OptimiseVideo
            ' resolves bare names against a tuner capture directory; external items store the full
            ' path. SourceType is "1" for external items and "0" otherwise.
            Dim xmlFile As New XmlDVROptimise With {.QueueItem = New XmlDVROptimise.QItem With {.ID = suffix, .Filename = If(item.m_tuner.IsExternalItem(), strf, item.m_tuner.OutputFile), .Title = fi.Name, .SplitPoints = tmpSplitPoints, .SplitRefTimePoints = tmpSplitRefTimePoints, .RequiredChapters = tmpRequiredChapters, .SourceType = If(item.m_tuner.IsExternalItem(), "1", "0"), .ChapterNames = chapterName}}
            OBLETRA.Utility.CV247Utility.Instance().WriteXmlDVROptimise(New FileInfo(Path.Combine(GetDVRCaptureFolder(), suffix & ".add")), xmlFile)
        Catch ex As Exception
            LogException(ex)
        End Try

        'End of generate chapters 

        GC.Collect()
    End Sub

    ''' <summary>
    ''' convertMessage is set only by OptimiseVideo's error paths and cleared at the start of each
    ''' item, so the dialog appears only while the latest item's error is stored.
    ''' </summary>
    Private Sub optimisationStatusLabel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles optimisationStatusLabel.Click
        If convertMessage <> "" Then

            Dim errorForm As New ElvaRia.ErrorDialogs.ErrorDialogForm( _
                ElvaRia.ErrorDialogs.ErrorConfigs.DVRPublisherTranscodingErrorConfig.Code, _
                ElvaRia.ErrorDialogs.ErrorConfigs.DVRPublisherTranscodingErrorConfig.Title, _
                convertMessage, _
                ElvaRia.ErrorDialogs.ErrorDialogFormTypes.OKMain, _
                ElvaRia.ErrorDialogs.ErrorConfigs.DVRPublisherTranscodingErrorConfig.KnowledgeBaseURL, _
                "ElvaRia Digital Video Recorder")

            errorForm.ShowDialog()
        End If
    End Sub

#End Region

End Class
