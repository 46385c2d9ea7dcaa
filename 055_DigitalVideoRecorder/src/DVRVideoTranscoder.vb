' Takes one recorded or external media file through an optional editing step and a background
' conversion, then hands the result to subscribers as a new package of chapters or audio items.
' BeginEditVideo must run first: it either shows the split editor or, in silent mode, builds a
' single-chapter queue item covering the whole duration, and it stores the silent and
' skip-transcoding flags. BeginOptimizeVideo then wires the optional progress form's cancel and
' import-complete events and starts TranscodeVideo on a low-priority worker thread. That thread
' either wraps the source file directly or runs the media converter over the queue item's split
' points, slices any subtitle file to match, raises TranscodingCompleted or TranscodingError,
' waits for the form to acknowledge import, and finally deletes temporary outputs and, when
' flagged, the source files.
Imports ElvaRia.Components.Configuration
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic.FileIO

Public Class DVRVideoTranscoder

#Region "Fields"

    ''' <summary>
    ''' Relative folder appended to the machine-wide CommonApplicationData folder by
    ''' GenerateOutputFilePath; sliced subtitle files are written there.
    ''' </summary>
    Public Const VIDEO_EDITOR_TEMP_DIR_PATH As String = "ElvaRia\VideoEditor"

    ''' <summary>
    ''' Passed back unchanged as the first argument of TranscodingCompleted; its Package_Type
    ''' selects audio versus video when transcoding is skipped.
    ''' </summary>
    Private _sourceClkPkg As ElvaRiaPackageUtil.ClkPackage = Nothing
    Private _dataPath As String = Nothing
    ''' <summary>
    ''' Replaced by a temp copy's path when the source has an MPEG extension, so later reads and the
    ''' Finally deletion act on the copy.
    ''' </summary>
    Private _sourceVideoFilePath As String = Nothing
    ''' <summary>
    ''' When not Nothing, TranscodeVideo slices it into per-chapter subtitle files; it is also
    ''' deleted in Finally when source deletion is required.
    ''' </summary>
    Private _sourceVideoSubtitleFilePath As String = Nothing
    ''' <summary>
    ''' Title of the resulting package on the transcoding path; set by BeginEditVideo from the
    ''' argument or from the editor's edited title.
    ''' </summary>
    Private _newVideoTitle As String = "New Video Title"
    Private _transcodingThread As System.Threading.Thread = Nothing
    ''' <summary>
    ''' Set only while TranscodeVideo converts; Cancel stops it through this field from the UI
    ''' thread, and Finally disposes and clears it.
    ''' </summary>
    Private _converter As ElvaRia.Components.MediaEditor.VideoConversion.IVideoConverter = Nothing
    ''' <summary>
    ''' Queue item holding split points, tick times, kept chapters and chapter names; TranscodeVideo
    ''' refuses to convert when it is Nothing.
    ''' </summary>
    Private _pendingTranscodeVideo As OBLETRA.Utility.XmlDVROptimise.QItem = Nothing
    ''' <summary>
    ''' Set by the progress form's cancel event; read after the converter aborts or throws to tell a
    ''' user cancel from a failure.
    ''' </summary>
    Private _hasTranscodingCancelled As Boolean = False
    ''' <summary>
    ''' Set by the form's import-complete event; the worker spins on it after raising
    ''' TranscodingCompleted.
    ''' </summary>
    Private _hasImportCompleteAcknowledged As Boolean = False
    ''' <summary>
    ''' Forced to True for MPEG sources, because the source path then points to a temp copy.
    ''' </summary>
    Private _deleteSourceFilesRquired As Boolean = True
    'add silent mode for batch action: not showing ui
    Private _silentMode As Boolean = False
    'Add skipTranscoding mode for Bathc Action: The source video is transcoding or not
    Private _skipTranscoding As Boolean = False

    ''' <summary>
    ''' Optional; if set before BeginOptimizeVideo, it receives progress, cancel and import events
    ''' and is closed when the worker ends.
    ''' </summary>
    Private _progressForm As frmDVRVideoTranscodingProgress = Nothing
#End Region
#Region "Events"

    ''' <summary>
    ''' Receives the original package, the newly built package and the progress form, which the
    ''' handler can use to raise ImportCompleted and release the waiting worker.
    ''' </summary>
    Public Delegate Sub VideoTranscodingCompleteHandler(ByVal sourceClkPkg As ElvaRiaPackageUtil.ClkPackage, ByVal tempVideoAndChapterData As ElvaRiaPackageUtil.ClkPackage, ByVal progressForm As frmDVRVideoTranscodingProgress)
    Public Delegate Sub VideoTranscodingErrorHandler(ByVal videoTranscodeErr As String)

    ''' <summary>
    ''' Both events are raised inside TranscodeVideo, so their handlers run on the worker thread.
    ''' </summary>
    Public Event TranscodingError As VideoTranscodingErrorHandler
    Public Event TranscodingCompleted As VideoTranscodingCompleteHandler

#End Region
#Region "Properties"
    Public Property VideoProgressForm() As frmDVRVideoTranscodingProgress
        Get
            Return _progressForm
        End Get
        Set(ByVal value As frmDVRVideoTranscodingProgress)
            _progressForm = value
        End Set
    End Property

#End Region
#Region "Constructor"

    Public Sub New(ByVal sourceClkPkg As ElvaRiaPackageUtil.ClkPackage, ByVal dataPath As String, ByVal sourceVideoFilePath As String, ByVal sourceVideoSubtitleFilePath As String)
        Me._sourceClkPkg = sourceClkPkg
        Me._dataPath = dataPath
        Me._sourceVideoFilePath = sourceVideoFilePath
        Me._sourceVideoSubtitleFilePath = sourceVideoSubtitleFilePath
    End Sub

#End Region
#Region "Public methods"

    ''' <summary>
    ''' Prepares _pendingTranscodeVideo and the mode flags for BeginOptimizeVideo. Returns 0 when
    ''' the wizard or silent setup ends with OK, 1 for any other dialog result including a movie
    ''' that fails to load (the result stays None), -1 for an empty or missing path or any
    ''' exception, and -2 when silent mode reads a non-positive duration.
    ''' </summary>
    Public Function BeginEditVideo(ByVal videoTitle As String, ByVal tunerFriendlyId As Byte, ByVal externalVideo As Boolean, Optional ByVal silentMode As Boolean = False, Optional ByVal skipTranscoding As Boolean = False, Optional ByVal mediaObjectType As ElvaRiaPackageUtil.ClkPackage.ObjectType = ElvaRiaPackageUtil.ClkPackage.ObjectType.Video) As Integer
        Dim returnValue As Integer = -1 ' Return 0 if completed, 1 if cancelled, -1 on failure, -2 if the media duration is invalid.
        ' Passed to the editor and stored as the queue item's SourceType: 1 for external media, 0
        ' for DVR recordings.
        Dim sourceType As Integer = 1
        Dim splitWizardResult As DialogResult = DialogResult.None
        Dim videoEditing As VideoEditFormForDirectShow = Nothing

        Try
            'Check if the selected video file path is empty
            If String.IsNullOrEmpty(Me._sourceVideoFilePath) Then
                Return returnValue
            End If

            If externalVideo Then
                sourceType = 1 'External Media
            Else
                sourceType = 0 ' DVR Media
            End If

            ' Stored here because TranscodeVideo and BeginOptimizeVideo read them later, on
            ' another call.
            Me._silentMode = silentMode
            Me._skipTranscoding = skipTranscoding

            'Check if the selected video file exists
            If IO.File.Exists(Me._sourceVideoFilePath) Then

                If (silentMode) Then

                    Me._newVideoTitle = videoTitle
                    ' The file name without extension becomes the queue item ID.
                    Dim ID As String = IO.Path.GetFileNameWithoutExtension(Me._sourceVideoFilePath)
                    Dim endTime As Long = 0
                    Dim mediaDuration As Double = 0

                    If (mediaObjectType = ElvaRiaPackageUtil.ClkPackage.ObjectType.Audio) Then
                        mediaDuration = ElvaRia.Upload.Components.VideoUtility.GetAudioDuration(Me._sourceVideoFilePath, False)
                    Else
                        mediaDuration = ElvaRia.Upload.Components.VideoUtility.GetVideoDuration(Me._sourceVideoFilePath, False)
                    End If


                    ' A zero or negative duration cannot span a chapter, so silent mode stops with
                    ' -2 before building a queue item.
                    If (mediaDuration <= 0) Then
                        returnValue = -2
                        Return returnValue
                    End If

                    ' Seconds to 100-nanosecond ticks, the unit later passed to
                    ' TimeSpan.FromTicks; 90.5 s gives 905,000,000, so SplitRefTimePoints becomes
                    ' "0|905000000".
                    endTime = CType(mediaDuration * 10000000, Long)

                    ' One whole-length chapter: split points "1|2" and ticks from zero to the end
                    ' make TranscodeVideo's loops add no interior split point, and
                    ' RequiredChapters "1" keeps that single segment.
                    Me._pendingTranscodeVideo = New OBLETRA.Utility.XmlDVROptimise.QItem() With {.ID = ID, .Filename = Me._sourceVideoFilePath, .Title = videoTitle, .SplitPoints = "1|2", .SplitRefTimePoints = String.Format("0|{0}", endTime), .RequiredChapters = "1", .SourceType = sourceType.ToString, .ChapterNames = "Chapter 1"}

                    ' Silent mode behaves as if the wizard returned OK.
                    splitWizardResult = Windows.Forms.DialogResult.OK
                Else
                    videoEditing = New VideoEditFormForDirectShow(Me._dataPath, tunerFriendlyId, sourceType, True)
                    videoEditing.VideoTitle = videoTitle

                    'Load the video
                    If videoEditing IsNot Nothing AndAlso videoEditing.LoadMovie(Me._sourceVideoFilePath, sourceType, Nothing) Then
                        ' Show the general editing wizard
                        ' An exception from the dialog is passed on to the outer handler.
                        splitWizardResult = videoEditing.ShowDialog()
                        ' Title and queue item are read back whatever the dialog result; the
                        ' caller decides from the return value whether to go on.
                        Me._newVideoTitle = videoEditing.VideoTitle
                        Me._pendingTranscodeVideo = videoEditing.CVOptimiseQueue
                        ' Disposed and cleared here so Finally does not dispose it again; if
                        ' ShowDialog throws, Finally does the disposal.
                        videoEditing.Dispose()
                        videoEditing = Nothing
                    End If
                End If

            Else
                ' A missing file is reported to the user and returns -1; the message names audio
                ' or video from mediaObjectType.
                Dim msg As String = "The ElvaRia Digital Video Recorder could not find selected video file:" + vbCrLf + vbCrLf + Me._sourceVideoFilePath
                If (mediaObjectType = ElvaRiaPackageUtil.ClkPackage.ObjectType.Audio) Then
                    msg = "The ElvaRia Digital Video Recorder could not find selected audio file:" + vbCrLf + vbCrLf + Me._sourceVideoFilePath
                End If
                MsgBox(msg, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "ElvaRia Digital Video Recorder")
                Return returnValue

            End If

            ' Process the result
            If splitWizardResult = DialogResult.OK Then
                returnValue = 0
            Else ' Canceled
                returnValue = 1
            End If
        Catch ex As Exception
            ' Any exception shows a warning and leaves returnValue at -1, since it is only set to
            ' 0 or 1 after every earlier step succeeds.
            Dim msg As String = "The ElvaRia Digital Video Recorder could not start to edit current video file." + vbCrLf + vbCrLf + ex.Message
            If (mediaObjectType = ElvaRiaPackageUtil.ClkPackage.ObjectType.Audio) Then
                msg = "The ElvaRia Digital Video Recorder could not start to edit current audio file." + vbCrLf + vbCrLf + ex.Message
            End If
            MsgBox(msg, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "ElvaRia Digital Video Recorder")
        Finally
            If videoEditing IsNot Nothing Then
                videoEditing.Dispose()
            End If
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Call after BeginEditVideo, and set VideoProgressForm first if progress is wanted, since the
    ''' form's handlers are attached only here. The work runs on a new lowest-priority thread; this
    ''' method returns right after starting it, and any setup exception is only logged.
    ''' </summary>
    Public Sub BeginOptimizeVideo(Optional ByVal deleteSourceFiles As Boolean = True, Optional ByVal mediaObjectType As ElvaRiaPackageUtil.ClkPackage.ObjectType = ElvaRiaPackageUtil.ClkPackage.ObjectType.Video)
        Try
            Me._deleteSourceFilesRquired = deleteSourceFiles
            Me._transcodingThread = CaptureAndConvert.Utilities.ThreadFactory.CreateThread(AddressOf Me.TranscodeVideo)
            Me._transcodingThread.Priority = System.Threading.ThreadPriority.Lowest
            Me._transcodingThread.Name = "VideoAudioEditing Thread"

            ' set the transcoding cancel event here
            If Me._progressForm IsNot Nothing Then
                ' These handlers set the flags that TranscodeVideo reads; TranscodeVideo's Finally
                ' removes them again.
                AddHandler Me._progressForm.TranscodingCancelled, AddressOf Me.OnCancelTranscoding
                AddHandler Me._progressForm.ImportCompleted, AddressOf Me.OnLibraryImportComplete
                ' With transcoding the form offers cancel; without it the UI goes straight to the
                ' import message.
                If (Not Me._skipTranscoding) Then
                    Me._progressForm.SetCancellationUIControl(True)
                    Me._progressForm.UpdateMessage("Transcoding video...")
                Else
                    Me._progressForm.ResetUIControls(True)
                    Dim message As String = "Importing video to library..."
                    If (mediaObjectType = ElvaRiaPackageUtil.ClkPackage.ObjectType.Audio) Then
                        message = "Importing audio to library..."
                    End If
                    Me._progressForm.UpdateMessage(message)
                End If
                'Pop up progress form
                Me._progressForm.BringToFront()
            End If
            ' Pumps pending messages so the form repaints before the worker starts.
            Application.DoEvents()

            'Start the transcoding thread
            Me._transcodingThread.Start()
        Catch ex As Exception
            DVRUtility.Log(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Builds a unique path in CommonApplicationData\ElvaRia\VideoEditor, creating the folder when
    ''' absent, named by a GUID in "N" format (32 hex digits, no hyphens) followed directly by the
    ''' extension, so callers pass the dot, as in ".srt". Returns Nothing if any step throws, after
    ''' logging.
    ''' </summary>
    Public Shared Function GenerateOutputFilePath(ByVal outputFileExtension As String) As String
        Dim outputFolder As String = Nothing
        Dim outputFilePath As String = Nothing
        Try
            'Common App data \ElvaRia\VideoEditor
            outputFolder = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), VIDEO_EDITOR_TEMP_DIR_PATH)

            If Not System.IO.Directory.Exists(outputFolder) Then
                System.IO.Directory.CreateDirectory(outputFolder)
            End If

            Dim outputFileName As String = String.Format("{0}{1}", Guid.NewGuid.ToString("N"), outputFileExtension)
            outputFilePath = System.IO.Path.Combine(outputFolder, outputFileName)
        Catch ex As Exception
            DVRUtility.Log(ex.ToString)
        End Try

        Return outputFilePath
    End Function

    ''' <summary>
    ''' Deletes each transcoded file, then the chapterization XML sharing the source file's base
    ''' name in the default capture folder. Each deletion goes through DeleteTempFiles, so one
    ''' failure does not stop the rest; a Nothing list is skipped.
    ''' </summary>
    Public Shared Sub DeleteVideoEditingTempFiles(ByVal sourceFile As String, ByVal transcodedFiles As List(Of String))
        Dim dvrMetadataFilePaths As List(Of String) = Nothing

        Try
            dvrMetadataFilePaths = GetDvrEditingMetadataFiles(sourceFile)

            If (transcodedFiles IsNot Nothing) Then
                For Each singleTranscodingFilePath As String In transcodedFiles
                    DeleteTempFiles(singleTranscodingFilePath)
                Next
            End If

            If (dvrMetadataFilePaths IsNot Nothing) Then
                For Each singleDvrMetadataFilePath As String In dvrMetadataFilePaths
                    DeleteTempFiles(singleDvrMetadataFilePath)
                Next
            End If
        Catch ex As Exception
            DVRUtility.Log(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Only stops a running conversion; before Run starts or after Finally clears _converter this
    ''' does nothing. TranscodeVideo checks Aborted once Run returns.
    ''' </summary>
    Public Sub Cancel()
        If Me._converter IsNot Nothing Then
            Me._converter.Stop()
        End If
    End Sub
#End Region
#Region "Private Methods"

    Private Shared Sub DeleteTempFiles(ByVal filePath As String)
        Try
            ' Null, empty and missing paths are ignored; attributes are reset first because
            ' File.Delete refuses read-only files. Errors are logged, never thrown.
            If Not String.IsNullOrEmpty(filePath) AndAlso IO.File.Exists(filePath) Then
                IO.File.SetAttributes(filePath, IO.FileAttributes.Normal)

                IO.File.Delete(filePath)
            End If
        Catch ex As Exception
            DVRUtility.Log(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Returns a one-item list: the default capture folder plus the source base name and
    ''' ".chapterization.xml", so "rec01.mpg" gives "rec01.chapterization.xml". On error it returns
    ''' Nothing or an empty list, both of which DeleteVideoEditingTempFiles tolerates.
    ''' </summary>
    Private Shared Function GetDvrEditingMetadataFiles(ByVal sourceVideoFilePath As String) As List(Of String)
        Dim outputFileNames As List(Of String) = Nothing
        Dim sourceFileName As String = Nothing

        Try
            sourceFileName = System.IO.Path.GetFileNameWithoutExtension(sourceVideoFilePath)

            outputFileNames = New List(Of String)
            outputFileNames.Add(System.IO.Path.Combine(CaptureAndConvert.Utilities.DirectShowUtils.Instance.GetFullPathToDefaultCaptureFolder(CaptureAndConvert.ApplicationSource.ElvaRiaMulti), sourceFileName & ".chapterization.xml"))
        Catch ex As Exception
            DVRUtility.Log(ex.ToString)
        End Try
        Return outputFileNames
    End Function

    ''' <summary>
    ''' Runs on the worker thread. After optional MPEG copying it either wraps the source as a
    ''' single chapter or audio item, or converts the queue item into chapter files, then raises
    ''' TranscodingCompleted and, with a progress form, waits until import is acknowledged. Finally
    ''' disposes the converter, closes the form and deletes temporary files on every exit path.
    ''' </summary>
    Private Sub TranscodeVideo()
        Dim filesTranscoded As List(Of String) = Nothing
        Dim baseNameSplitPoints As String = ""
        Dim baseNameSplitPointTicks As String = ""
        Dim baseNameRequiredChapters As String = ""
        Dim baseNameTitles As String() = Nothing
        Dim transcodeVideoEntireDuration As Boolean = True
        Dim vci As ElvaRiaPackageUtil.ClkPackage = Nothing
        Dim splitPointSubtitleFiles As String() = Nothing

        Try
            'Check the video extension is with .mpg
            Dim extension As String = IO.Path.GetExtension(Me._sourceVideoFilePath)

            ' Only extensions ending in mpeg or mpg, compared case-insensitively, take this path;
            ' the copy goes to the system temp folder under the same file name.
            If (extension.EndsWith("mpeg", StringComparison.CurrentCultureIgnoreCase) = True Or extension.EndsWith("mpg", StringComparison.CurrentCultureIgnoreCase) = True) Then

                'make a copy of the input video to the temp path
                Dim tempFilePath As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetFileName(Me._sourceVideoFilePath))

                ' Clears any earlier copy with the same name, since File.Copy without overwrite
                ' fails on an existing target; File.Delete does not throw when the file is absent.
                System.IO.File.Delete(tempFilePath)
                System.IO.File.Copy(Me._sourceVideoFilePath, tempFilePath)

                Me._sourceVideoFilePath = tempFilePath
                ' The source path now names the temp copy, so deleting it in Finally removes the
                ' copy; the flag also makes Finally delete the subtitle file path.
                Me._deleteSourceFilesRquired = True
            End If

            ' Skipping transcoding uses the source file itself as the only item; the duration is
            ' truncated to whole seconds by Int, so 125.9 s stores 125.
            If (Me._skipTranscoding) Then
                vci = New ElvaRiaPackageUtil.ClkPackage
                vci.Title = System.IO.Path.GetFileNameWithoutExtension(Me._sourceVideoFilePath)


                If (Me._sourceClkPkg.Package_Type = ElvaRiaPackageUtil.ClkPackage.ObjectType.Audio) Then

                    Dim mediaDuration As Double = ElvaRia.Upload.Components.VideoUtility.GetAudioDuration(Me._sourceVideoFilePath, False)
                    Dim newAudio As ElvaRiaPackageUtil.ClkPackage.Audio = New ElvaRiaPackageUtil.ClkPackage.Audio()

                    newAudio.Number = 1
                    newAudio.Path = Me._sourceVideoFilePath
                    newAudio.Time = CType(Int(mediaDuration), Integer)
                    newAudio.Title = "Chapter 1"

                    vci.Audios.Add(newAudio)

                    vci.Duration = ElvaRia.Components.MediaEditor.DurationUtils.ToReadableDuration(newAudio.Time)
                Else

                    Dim mediaDuration As Double = ElvaRia.Upload.Components.VideoUtility.GetVideoDuration(Me._sourceVideoFilePath, False)
                    Dim newChapter As ElvaRiaPackageUtil.ClkPackage.Chapter = New ElvaRiaPackageUtil.ClkPackage.Chapter()

                    newChapter.Number = 1
                    newChapter.Path = Me._sourceVideoFilePath
                    newChapter.Time = CType(Int(mediaDuration), Integer)
                    newChapter.Title = "Chapter 1"

                    vci.Chapters.Add(newChapter)

                    vci.Duration = ElvaRia.Components.MediaEditor.DurationUtils.ToReadableDuration(newChapter.Time)
                End If

            Else
                ' Without a queue item there is nothing to split; the error event fires and Exit
                ' Sub still runs the Finally cleanup.
                If Me._pendingTranscodeVideo Is Nothing Then
                    RaiseEvent TranscodingError("Failed to start transcoding due to missing video information!")
                    Exit Sub
                End If
                filesTranscoded = New List(Of String)
                DVRUtility.LnLog(String.Format("Trandcode {0}...", Me._newVideoTitle))

                baseNameSplitPoints = Me._pendingTranscodeVideo.SplitPoints
                baseNameSplitPointTicks = Me._pendingTranscodeVideo.SplitRefTimePoints
                ' Appending "|1" gives chapterRequired one more element than the queue item lists;
                ' the silent-mode value "1" becomes "1|1".
                baseNameRequiredChapters = Me._pendingTranscodeVideo.RequiredChapters & "|1"

                If Me._pendingTranscodeVideo.ChapterNames IsNot Nothing Then
                    baseNameTitles = Me._pendingTranscodeVideo.ChapterNames.Split("|"c)
                End If


                ' All three are pipe-separated; with the silent values, splitPoints is {"1","2"},
                ' splitPointTicks {"0", end} and chapterRequired {"1","1"}.
                Dim splitPoints As String() = baseNameSplitPoints.Split("|"c)
                Dim splitPointTicks As String() = baseNameSplitPointTicks.Split("|"c)
                Dim chapterRequired As String() = baseNameRequiredChapters.Split("|"c)

                'Decide transcode entire or single chapter duration - only one video duration
                If baseNameSplitPointTicks.Length > 0 Then
                    transcodeVideoEntireDuration = False
                End If

                Dim tempListOfStartingPoints As New ArrayList
                Dim tempListOfStartingPointTicks As New ArrayList
                Dim tempListOfChapterRequired As New ArrayList

                ' Skips the first and last entries as split positions but reads a kept flag for
                ' each segment; with n split values there are n-1 segments, and for "1|2" the loop
                ' runs once, adding no position and one True flag.
                For i As Integer = 0 To splitPoints.Length - 2
                    If i > 0 Then
                        tempListOfStartingPoints.Add(CLng(splitPoints(i)))
                    End If

                    If CInt(chapterRequired(i)) = 1 Then
                        tempListOfChapterRequired.Add(True)
                    Else
                        tempListOfChapterRequired.Add(False)
                    End If
                Next
                If Not transcodeVideoEntireDuration Then
                    ' Interior tick values only: "0|a|b|end" yields {a, b}; "0|end" yields none,
                    ' so the whole file stays one segment.
                    For i As Integer = 0 To splitPointTicks.Length - 2 'Ignore last split point
                        If i > 0 Then
                            tempListOfStartingPointTicks.Add(CLng(splitPointTicks(i)))
                        End If
                    Next
                End If

                'Covert start and end point as long[]
                Dim allStartingPoints As Long() = CType(tempListOfStartingPoints.ToArray(GetType(Long)), Long())
                ' Despite the name, these are the interior tick positions; the clone gives
                ' subtitle slicing its own array, separate from the one handed to the converter.
                Dim allEndingPoints As Long() = CType(tempListOfStartingPointTicks.ToArray(GetType(Long)), Long())
                Dim allEndingPointTicks As Long() = CType(allEndingPoints.Clone, Long())

                'Convert chapter required as bool[]
                Dim chapterToBeKept As Boolean() = CType(tempListOfChapterRequired.ToArray(GetType(Boolean)), Boolean())

                'Convert new ElvaRia ConversionContext BindingSelection context - String[], Long[], Bool[]
                Dim converContext As New ElvaRia.Components.MediaEditor.VideoConversion.ConversionContext
                converContext.Strategy = DVRUtility.GetConversionStrategy(Me._pendingTranscodeVideo.Filename)
                converContext.ApplicationSource = CaptureAndConvert.ApplicationSource.ElvaRiaMulti
                converContext.SourceFileNames = New String() {Me._pendingTranscodeVideo.Filename}
                converContext.UseFrame = transcodeVideoEntireDuration
                ' Frame mode uses the split-point values, tick mode the interior ticks.
                converContext.SplitPoints = If(transcodeVideoEntireDuration, allStartingPoints, allEndingPoints)
                converContext.EnabledSegments = chapterToBeKept
                converContext.TargetDirectory = CaptureAndConvert.Utilities.DirectShowUtils.Instance.GetFullPathToDefaultCaptureFolder(CaptureAndConvert.ApplicationSource.ElvaRiaMulti)
                converContext.IndexPath = CaptureAndConvert.Utilities.DirectShowUtils.Instance.GetFullPathToDefaultCaptureFolder(CaptureAndConvert.ApplicationSource.ElvaRiaMulti)

                ' Setup convert
                Dim elvaRiaConvert As ElvaRia.Components.MediaEditor.VideoConversion.ConversionContext = converContext

                Dim container As New System.ComponentModel.Design.ServiceContainer()

                container.AddService(GetType(ElvaRia.Components.MediaEditor.VideoConversion.ConversionContext), elvaRiaConvert)

                ' Add progress monitor
                Dim progressContainer As New ElvaRia.Components.MediaEditor.ProgressMonitorContainer()
                ' Stored in the field so Cancel can reach it from the UI thread while Run blocks
                ' this thread.
                Me._converter = ElvaRia.Components.MediaEditor.VideoConversion.VideoConverterFactory.CreateConverter(elvaRiaConvert)

                ' Track errors
                AddHandler Me._converter.FatalError, Sub(sender As Object, ex As EventArgs)
                                                         ' Forwards the error only when the converter reports
                                                         ' HasError; the event args are cast to
                                                         ' EventArgWrapper to read the exception message.
                                                         If Me._converter.HasError Then
                                                             RaiseEvent TranscodingError(CType(ex, ElvaRia.Components.MediaEditor.VideoConversion.EventArgWrapper).ex.Message)
                                                         End If
                                                     End Sub
                Try
                    If Not IsNothing(Me._progressForm) Then
                        ' The form becomes a progress monitor; the container is registered below
                        ' whether or not this succeeded.
                        progressContainer.AddMoniter(Me._progressForm)
                    End If
                Catch ex As Exception
                    container.RemoveService(GetType(ElvaRia.Components.MediaEditor.IProgressMonitor))
                End Try

                container.AddService(GetType(ElvaRia.Components.MediaEditor.IProgressMonitor), progressContainer)

                ' Run convert
                Me._converter.Run(container)

                ' Run blocks until conversion ends; its output names are collected even on abort
                ' so the cleanup below and Finally can delete them.
                filesTranscoded.AddRange(Me._converter.OutputFileNames)

                ' An abort is logged as a user cancel when the form raised TranscodingCancelled,
                ' otherwise as a failure; either way outputs are deleted and no completion or
                ' error event fires. Closing the form and clearing the field here makes Finally
                ' skip a second close and the handler removal.
                If Me._converter.Aborted Then
                    If Me._hasTranscodingCancelled Then
                        DVRUtility.Log("Conversion is cancelled by user on " + Me._newVideoTitle)
                        Application.DoEvents()
                        System.Threading.Thread.Sleep(500)
                        If Me._progressForm IsNot Nothing Then
                            Me.CloseProgressForm()
                            Me._progressForm = Nothing
                        End If
                    Else
                        DVRUtility.Log("Conversion failed on " + Me._newVideoTitle)
                    End If

                    ' Perform cleanup 
                    If Me._converter.OutputFileNames IsNot Nothing Then
                        For Each tempOutputFilePath As String In Me._converter.OutputFileNames
                            DeleteTempFiles(tempOutputFilePath)
                        Next
                    End If
                    Exit Sub
                End If


                Application.DoEvents()

                System.Threading.Thread.Sleep(1000)
                If Me._progressForm IsNot Nothing Then
                    ' Silent mode ends at a completion message; otherwise the form switches to the
                    ' import message.
                    If Me._silentMode Then
                        Me._progressForm.ResetUIControls(False)
                        Me._progressForm.UpdateMessage("Video transcoding is completed.")
                    Else
                        Me._progressForm.ResetUIControls(True)
                        Me._progressForm.UpdateMessage("Importing video to library...")
                    End If
                    Application.DoEvents()
                End If

                If Me._sourceVideoSubtitleFilePath IsNot Nothing Then
                    ' Sliced at the same tick positions and kept-segment flags as the video, so
                    ' subtitle file i is paired with transcoded file i below.
                    splitPointSubtitleFiles = Me.SpliceSubtitle(Me._sourceVideoSubtitleFilePath, allEndingPointTicks, chapterToBeKept)
                End If
                vci = New ElvaRiaPackageUtil.ClkPackage
                vci.Title = Me._newVideoTitle


                Dim vciDuration As TimeSpan = New TimeSpan()

                ' One chapter per output file, numbered from 1; titles come from ChapterNames by
                ' the same index.
                For i As Integer = 0 To filesTranscoded.Count - 1
                    Dim chapter2 As New ElvaRiaPackageUtil.ClkPackage.Chapter
                    chapter2.Number = i + 1

                    If baseNameTitles IsNot Nothing Then
                        chapter2.Title = baseNameTitles(i)
                    End If

                    chapter2.Path = filesTranscoded(i)

                    If splitPointSubtitleFiles IsNot Nothing Then
                        If chapter2.SubtitleFile Is Nothing Then
                            chapter2.SubtitleFile = New ElvaRiaPackageUtil.ClkPackage.ChapterSubtitle
                        End If

                        chapter2.SubtitleFile.Path = splitPointSubtitleFiles(i)
                    End If

                    vci.Chapters.Add(chapter2)

                    Try
                        Dim newChapterDuration As Double = CaptureAndConvert.Utilities.DirectShowUtils.Instance.GetVideoFileDuration(CaptureAndConvert.ApplicationSource.ElvaRiaMulti, chapter2.Path)
                        ' Each chapter's seconds are rounded by CInt before summing: 12.4 s and
                        ' 30.6 s give 12 + 31 = 43 s. A chapter whose duration cannot be read is
                        ' logged and adds nothing.
                        vciDuration = vciDuration.Add(TimeSpan.FromSeconds(CInt(newChapterDuration)))
                    Catch ex As Exception
                        DVRUtility.Log(ex.ToString())
                    End Try
                Next

                vci.Duration = ElvaRia.Components.MediaEditor.DurationUtils.ToReadableDuration(CType(vciDuration.TotalSeconds, Integer))
            End If

            If (Me._progressForm IsNot Nothing) Then
                ' Marked before raising the event so the form already knows import is in progress
                ' when the handler runs.
                Me._progressForm.HasImportStarted = True
            End If
            ' Raise event
            RaiseEvent TranscodingCompleted(Me._sourceClkPkg, vci, Me._progressForm)

            If Me._progressForm IsNot Nothing Then
                ' Holds this thread, and with it the Finally that deletes the transcoded and
                ' source files, until the form raises ImportCompleted; without a form there is no
                ' wait.
                While Not Me._hasImportCompleteAcknowledged
                    Application.DoEvents()
                    Threading.Thread.Sleep(5)
                End While
            End If

        Catch ex As Threading.ThreadAbortException
            ' A thread abort is only logged; the Finally cleanup still runs.
            DVRUtility.Log(ex.ToString())
        Catch ex As Exception
            ' Three beeps mark a failure audibly, even when no form is shown.
            Beep()
            System.Threading.Thread.Sleep(200)
            Beep()
            System.Threading.Thread.Sleep(200)
            Beep()

            ' Perform cleanup 
            If Me._converter IsNot Nothing AndAlso Me._converter.OutputFileNames IsNot Nothing Then
                For Each tempOutputFilePath As String In Me._converter.OutputFileNames
                    DeleteTempFiles(tempOutputFilePath)
                Next
            End If

            ' A cancel that surfaces as an exception is handled like an abort; otherwise the form
            ' is flagged as errored and TranscodingError carries the message.
            If Me._hasTranscodingCancelled Then
                DVRUtility.Log("Conversion is cancelled by user on " + Me._newVideoTitle)
                Application.DoEvents()
                System.Threading.Thread.Sleep(500)
                If Me._progressForm IsNot Nothing Then
                    Me.CloseProgressForm()
                    Me._progressForm = Nothing
                End If
            Else
                DVRUtility.Log("Conversion failed on " + Me._newVideoTitle)

                If Me._progressForm IsNot Nothing Then
                    Me._progressForm.TranscodeErrored = True
                End If

                RaiseEvent TranscodingError(ex.Message)
            End If
        Finally
            ' Runs on every exit path, including both Exit Sub returns.
            If Me._converter IsNot Nothing Then
                Me._converter.Dispose()
                Me._converter = Nothing
            End If
            If Me._progressForm IsNot Nothing Then
                RemoveHandler Me._progressForm.TranscodingCancelled, AddressOf Me.OnCancelTranscoding
                RemoveHandler Me._progressForm.ImportCompleted, AddressOf Me.OnLibraryImportComplete
                Me.CloseProgressForm()
                Me._progressForm = Nothing
            End If
            ' Deletes the transcoded chapter files and the chapterization XML on every path, after
            ' the import wait above when a form exists.
            DeleteVideoEditingTempFiles(Me._sourceVideoFilePath, filesTranscoded)
            If Me._deleteSourceFilesRquired Then
                DeleteTempFiles(Me._sourceVideoFilePath)
                DeleteTempFiles(Me._sourceVideoSubtitleFilePath)
            End If
            ' Per-chapter subtitle files from SpliceSubtitle are temporary too.
            If splitPointSubtitleFiles IsNot Nothing Then
                For Each singleChapterSubtitleFile As String In splitPointSubtitleFiles
                    DeleteTempFiles(singleChapterSubtitleFile)
                Next
            End If
            Me._transcodingThread = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Loads the SRT file, cuts it at the given tick positions and saves one GUID-named .srt per
    ''' kept segment, compacting the results: segments {True, False, True} produce two files from
    ''' sections 0 and 2. Returns Nothing for an empty path, a Nothing slice result or any logged
    ''' exception.
    ''' </summary>
    Private Function SpliceSubtitle(ByVal subtitleFilePath As String, ByVal splitPoints As Long(), ByVal segments As Boolean()) As String()
        Dim outputSubFiles As String() = Nothing
        Dim srtDocument As ElvaRia.Components.MediaEditor.Srt.SrtDocument = Nothing
        Dim splitPointSpans As TimeSpan() = Nothing
        Dim srtSections As ElvaRia.Components.MediaEditor.Srt.SrtDocument() = Nothing
        Try
            If Not (String.IsNullOrEmpty(subtitleFilePath)) Then
                srtDocument = New ElvaRia.Components.MediaEditor.Srt.SrtDocument
                srtDocument.Load(subtitleFilePath)

                'construct split points
                ReDim splitPointSpans(splitPoints.Length - 1)
                For i As Integer = 0 To splitPoints.Length - 1
                    splitPointSpans(i) = TimeSpan.FromTicks(splitPoints(i))
                Next

                'Slice document
                srtSections = ElvaRia.Components.MediaEditor.Srt.SrtSlicer.Split(srtDocument, splitPointSpans)

                If srtSections IsNot Nothing Then
                    ' Sized to the count of True flags, so the array holds only kept segments.
                    ReDim outputSubFiles(segments.Where(Function(seg) seg).Count - 1)

                    Dim k As Integer = 0
                    For i As Integer = 0 To segments.Length - 1
                        If segments(i) Then
                            Dim outputSubFilePath As String = GenerateOutputFilePath(".srt")

                            srtSections(i).Save(outputSubFilePath)

                            outputSubFiles(k) = outputSubFilePath
                            k = k + 1
                        End If
                    Next
                End If

            End If
        Catch ex As Exception
            DVRUtility.Log(ex.ToString)
        End Try

        Return outputSubFiles
    End Function

    ''' <summary>
    ''' Sets the flag before stopping so the worker sees a cancel, not a failure, when the converter
    ''' stops.
    ''' </summary>
    Private Sub OnCancelTranscoding(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Me._hasTranscodingCancelled = True

            Me.Cancel()
        Catch ex As Exception
            DVRUtility.Log(ex.ToString())
        End Try
    End Sub

    Private Sub CloseProgressForm()
        ' The Action is bound to the current form instance when created, so callers can clear
        ' _progressForm right after this returns.
        OBLETRA.Utility.CV247Utility.Instance().UIThreadInvoke(Me._progressForm, New Action(AddressOf Me._progressForm.Close))
    End Sub

    Private Sub OnLibraryImportComplete(ByVal sender As Object, ByVal e As EventArgs)
        ' Releases the wait loop at the end of TranscodeVideo's success path.
        Me._hasImportCompleteAcknowledged = True
    End Sub

#End Region
End Class
