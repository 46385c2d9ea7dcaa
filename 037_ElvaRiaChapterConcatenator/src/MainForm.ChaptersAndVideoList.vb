' Prepares library video chapters for concatenation, merges them, and keeps the form's video grid
' current. The methods chain through their data: LoadClkPackageData reads a package and
' GetSelectedChapterIds takes its IDs. ValidateVideoChapters checks those IDs and turns them into
' stored file names, which LoadSelectedChapters copies and decrypts. GetSelectedChapterDetails
' orders the chapter records, and PerformVideoMerging stitches the copies with those records. The
' shared isStopped flag lets long copies and conversions end early, and Me.Value carries
' percentage progress for each stage. The remaining methods rebuild the video grid, re-running on
' the UI thread when called from elsewhere.
#Region "Imports"

Imports System.Threading
Imports System.IO
Imports ElvaRia.CvControls.CvNumberBox
Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.Data.Local
Imports ElvaRia.Components.MediaEditor.Srt
Imports ElvaRia.VideoStitcher
Imports ElvaRiaPackageUtil
Imports ElvaRiaPackageUtil.ClkPackage
Imports ElvaRiaPackageUtil.Log
Imports Chapter = ElvaRiaPackageUtil.ClkPackage.Chapter

#End Region

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IServiceProvider, IProgressMonitor

#Region "Class Variables"

#End Region

    ''' <summary>
    ''' Stitches the decrypted chapter copies into one output video, and into one merged SRT where
    ''' subtitles can be loaded. It returns True once the video stitch reports 100 percent.
    ''' selectedChapterFilePaths needs at least one path, because its first entry picks both the
    ''' output extension and the MP4 route. Every return passes through the Finally, which deletes
    ''' the input files, the extracted SRTs and the intermediate .ts files, so callers must treat
    ''' the inputs as consumed.
    ''' </summary>
    Private Function PerformVideoMerging(selectedChapterFilePaths As List(Of String),
                                         selectedChapterDetails As List(Of Chapter),
                                         ByRef mergedVideoFilePath As String,
                                         ByRef mergedSubtitleFilepath As String) As Boolean
        ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(Nothing, "PerformVideoMerging...", "")

        Dim result As Boolean = False
        Dim stitcher As VideoStitcher.VideoStitcher = Nothing
        Dim chapterSrtInfoList As Queue(Of ChapterSrtInfo) = Nothing
        Dim srtStitcherSupported As Boolean = False
        Dim tsFilePaths As List(Of String) = Nothing
        Try
            'Merge videos
            Try
                ' Building the stitcher can already fail to start FFmpeg; that case returns False
                ' before any output path is generated.
                stitcher = New VideoStitcher.VideoStitcher
            Catch ex As FFMpegProcessLoadException
                UpdateMessage(ex.Message, Nothing)
                Return False
            End Try
            Try
                ' The output path takes the first chapter's extension, which relies on all
                ' chapters sharing it, as ValidateVideoChapters requires.
                If stitcher IsNot Nothing Then
                    'Generate output video filename
                    mergedVideoFilePath = DigitalVideoRecorder.DVRVideoTranscoder.GenerateOutputFilePath(Path.GetExtension(selectedChapterFilePaths(0)))

                    ' MP4 inputs are first rewritten as MPEG transport streams, and those streams
                    ' are stitched with the flag set to True; other formats are stitched directly
                    ' with False.
                    If IsMP4Video(selectedChapterFilePaths(0)) Then
                        ' Convert MP4 file to MPEG transport stream files if applicable
                        If tsFilePaths Is Nothing Then
                            tsFilePaths = New List(Of String)
                        End If

                        For Each mp4FilePath As String In selectedChapterFilePaths
                            ' A stop request leaves the loop before the next conversion starts, so
                            ' the remaining files are skipped.
                            If isStopped Then
                                Exit For
                            End If

                            Dim operationText As String = "Converting to mpeg transport streams..."
                            ' Progress is reset for each file, so the bar shows each conversion on
                            ' its own.
                            Me.Value = 0 ' reset file processing progress bar
                            UpdateMessage(operationText, Nothing)

                            ' Convert MP4 file to MPEG transport stream file
                            Dim tsFilePath As String = Path.ChangeExtension(mp4FilePath, ".ts")
                            ' Each .ts file sits beside its source with only the extension
                            ' changed, so 12.mp4 becomes 12.ts in the same folder. The path is
                            ' recorded before conversion starts, so cleanup also covers a
                            ' half-written file.
                            tsFilePaths.Add(tsFilePath)
                            stitcher.ConvertMp4ToTs(mp4FilePath, tsFilePath)

                            ' Wait until the operation is done
                            Try
                                ' ConvertMp4ToTs returns before the work is done. This loop polls
                                ' GetProgress every 150 ms and mirrors it into Me.Value until it
                                ' reaches 100. An OperationFailedException raised while polling
                                ' ends the whole merge with False.
                                Dim progress = 0
                                While progress < 100
                                    progress = stitcher.GetProgress()
                                    Me.Value = progress
                                    Thread.Sleep(150)
                                End While
                            Catch ex As OperationFailedException
                                UpdateMessage(ex.Message, Nothing)
                                Return False
                            End Try

                        Next

                        ' When stopped, the converted streams are deleted here, each in its own
                        ' Try so one locked file does not keep the others from being removed, and
                        ' nothing is stitched.
                        If isStopped Then
                            If tsFilePaths IsNot Nothing Then
                                For Each tsFilePath As String In tsFilePaths
                                    Try
                                        If File.Exists(tsFilePath) Then
                                            File.Delete(tsFilePath)
                                        End If
                                    Catch ex As Exception
                                        ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, "An error occurred while cleaning up the temp mpeg transport stream files.", "{30BC97E0-A370-49C7-A0D5-9664882E987C}")
                                    End Try
                                Next
                            End If
                            Return False
                        End If
                        ' Stitch transport stream files
                        stitcher.Stitch(tsFilePaths, mergedVideoFilePath, True)
                    Else
                        stitcher.Stitch(selectedChapterFilePaths, mergedVideoFilePath, False)
                    End If
                End If
            Catch ex As FFMpegProcessLoadException
                ' Each known stitching failure maps to its own user message and a False result;
                ' any other exception is also logged before returning False.
                UpdateMessage("Failed to load FFMpeg.exe or the process is not found.", Nothing)
                Return False
            Catch ex As VideoStitcher.FileFormatException
                UpdateMessage(String.Format("Fail to merge the videos due to invalid file format exception.{0}Details: {1}", vbCrLf, ex.Message), Nothing)
                Return False
            Catch ex As DifferentCodecsException
                UpdateMessage("Failed to merge the videos due to different codec among the selected chapters.", Nothing)
                Return False
            Catch ex As DifferentFrameSizesException
                UpdateMessage("Failed to merge the videos due to different frame size among the selected chapters.", Nothing)
                Return False
            Catch ex As DifferentAudioFormatException
                UpdateMessage("Failed to merge the videos due to different audio format among the selected chapters.", Nothing)
                Return False
            Catch ex As Exception
                ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{6FFBD950-A6FF-4381-9006-A8BFEE8F78E3}")
                UpdateMessage("Unknown error while merging the videos. Please refer to the log file for more details.", Nothing)
                Return False
            End Try
            Try
                'Wait until the operation is done
                Dim progress = 0
                Dim operationText As String = "Merging chapters..."
                Me.Value = 0 ' reset file processing progress bar
                UpdateMessage(operationText, Nothing)

                ' Stitch also runs in the background, so the same 150 ms polling applies. Only
                ' reaching 100 or an OperationFailedException ends this loop.
                While (progress < 100)
                    progress = stitcher.GetProgress()
                    Me.Value = progress
                    Thread.Sleep(150)
                End While
            Catch ex As OperationFailedException
                UpdateMessage(ex.Message, Nothing)
                Return False
            End Try

            'Merge SRT files if available
            chapterSrtInfoList = New Queue(Of ChapterSrtInfo)
            ' LoadSrtFiles fills the queue from the chapter details, and its return value controls
            ' both the subtitle merge and the later deletion of the extracted SRT files.
            srtStitcherSupported = LoadSrtFiles(selectedChapterDetails, chapterSrtInfoList)

            Try
                ' Subtitle problems never fail the merge: an exception is only logged, and a False
                ' from MergeSubtitles clears mergedSubtitleFilepath. When subtitles are not
                ' supported, the ByRef argument keeps whatever value the caller passed in.
                If srtStitcherSupported Then
                    ' Merge SRT files if applicable
                    Dim subtitleStitcher As SrtStitcher = New SrtStitcher
                    mergedSubtitleFilepath = DigitalVideoRecorder.DVRVideoTranscoder.GenerateOutputFilePath(".srt")
                    If Not subtitleStitcher.MergeSubtitles(chapterSrtInfoList, mergedSubtitleFilepath) Then
                        mergedSubtitleFilepath = Nothing
                    End If
                End If
            Catch ex As Exception
                ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{2FD62CCF-8956-442C-A6B3-E9DAD694405D}")
            End Try

            ' Reaching this point means the video stitch finished, so progress is set to full
            ' whatever the last polled value was.
            Me.Value = Me.Maximum
            result = True
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{38BC1D3B-5DC0-4896-90AC-8A927D0ABD7F}")
        Finally
            'To remove the splitted files
            If selectedChapterFilePaths IsNot Nothing Then
                ' These are the decrypted working copies made by LoadSelectedChapters, so deleting
                ' them is part of every exit.
                selectedChapterFilePaths.ForEach(Sub(f) DeleteFile(f))
            End If

            'To remove the SRT extracted from Video levels
            If chapterSrtInfoList IsNot Nothing Then
                ' Extracted SRT files are deleted only when LoadSrtFiles reported support; the
                ' queue is cleared either way.
                If srtStitcherSupported Then
                    ForEach(chapterSrtInfoList, Sub(s) DeleteFile(s.SrtFilePath))
                End If
                chapterSrtInfoList.Clear()
                chapterSrtInfoList = Nothing
            End If

            'To remove the intermediate transport stream files
            If tsFilePaths IsNot Nothing Then
                ' After a stop the .ts files may already have been removed above; DeleteFile is
                ' called on the same paths again here.
                tsFilePaths.ForEach(Sub(f) DeleteFile(f))
            End If

            stitcher = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the package chapters whose ID appears in videoChapterIds, sorted by chapter Number
    ''' rather than by the order of the IDs. For IDs {7, 3}, where chapter 3 has Number 2 and
    ''' chapter 7 has Number 1, the result is chapter 7 then chapter 3. IDs with no matching chapter
    ''' are simply left out. A null package, ID list or chapter collection, or any exception,
    ''' returns Nothing instead of an empty list.
    ''' </summary>
    Private Function GetSelectedChapterDetails(clkPkg As ClkPackage, videoChapterIds As List(Of Integer)) As List(Of Chapter)
        Dim listChapter As List(Of Chapter) = Nothing
        Try
            If clkPkg IsNot Nothing AndAlso
                videoChapterIds IsNot Nothing AndAlso
                clkPkg.Chapters IsNot Nothing Then
                ' The query is deferred, so it actually runs in the loop below, still inside the
                ' Try.
                Dim chapterList = From videoChapter In clkPkg.Chapters
                                  Where videoChapterIds.IndexOf(videoChapter.ID) >= 0
                                  Select videoChapter
                                  Order By videoChapter.Number

                listChapter = New List(Of Chapter)
                For Each obj In chapterList
                    listChapter.Add(obj)
                Next
            End If
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{4759C0F3-EBD8-48BB-899D-20D33CB5E9A7}")
        End Try

        Return listChapter
    End Function

    ''' <summary>
    ''' Copies each named chapter file from the library's Files folder into a VideoEditor folder
    ''' under CommonApplicationData and decrypts each copy in place. It returns the copy paths in
    ''' input order. Any failure returns Nothing, and the Finally deletes the copies made so far. A
    ''' null videoFileList returns an empty list.
    ''' </summary>
    Private Function LoadSelectedChapters(videoFileList As List(Of String)) As List(Of String)
        Dim videoFileData As List(Of String) = New List(Of String)
        Dim srcFilePath As String = Nothing
        Dim destFilePath As String = Nothing
        Dim destFileDir As String = Nothing
        Dim crypto As CvCrypto = Nothing
        Dim isFileLoaded As Boolean = False
        Try
            If videoFileList IsNot Nothing Then
                crypto = New CvCrypto()
                ' CommonApplicationData is a machine-wide folder, so the working folder is created
                ' on first use.
                destFileDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElvaRia\VideoEditor")

                If Not Directory.Exists(destFileDir) Then
                    Directory.CreateDirectory(destFileDir)
                End If

                For Each videoFileName As String In videoFileList
                    ' DataPath is joined by plain formatting, so it must end with a path
                    ' separator. With DataPath D:\Lib\ and file 12.mp4, the source is
                    ' D:\Lib\Files\12.mp4.
                    srcFilePath = String.Format("{0}Files\{1}", DataPath, videoFileName)
                    destFilePath = Path.Combine(destFileDir, videoFileName)

                    Try
                        ' The position shown comes from IndexOf, so when a file name is repeated,
                        ' both entries report the first one's position.
                        UpdateMessage(String.Format("Loading video(s) from video data repository... ({0}/{1})", (videoFileList.IndexOf(videoFileName) + 1), videoFileList.Count), Nothing)
                        ' False means the copy was stopped. The partial copy is added to the list
                        ' only so the Finally cleanup deletes it once Nothing is returned.
                        If Not CopyFileWithProgressUpdate(srcFilePath, destFilePath, True) Then
                            videoFileData.Add(destFilePath)
                            Return Nothing
                        End If

                    Catch ex As Exception
                        ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, String.Format("The affected chapter file: {0}", srcFilePath), "{B8DE6BCA-626B-497C-BAC9-1F17A372704E}")
                        Return Nothing
                    End Try

                    ' The path is recorded before decryption, so if DecryptFile throws, the outer
                    ' Catch returns Nothing and the Finally still deletes this copy.
                    If File.Exists(destFilePath) Then
                        videoFileData.Add(destFilePath)

                        If crypto IsNot Nothing Then
                            crypto.DecryptFile(destFilePath)
                        End If
                    Else
                        ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(Nothing, String.Format("Unable to copy the file from {0} to {1}. Please ensure sufficient file access permission is granted for the current user.", srcFilePath, destFilePath), "{C048E7CB-4AD0-437C-8BB8-95283CF72316}")
                        Return Nothing
                    End If
                Next
                ' Set only after every file is copied and decrypted; the Finally uses it to tell
                ' success from any early return.
                isFileLoaded = True
            End If
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{87C331F6-AC4F-4518-9531-3703D1F16BF5}")
            Return Nothing
        Finally
            Try
                If Not isFileLoaded Then
                    'To clean the copied video file from Video Editor Data Folder
                    If Not IsNothing(videoFileData) AndAlso videoFileData.Count > 0 Then
                        ' A Return Nothing has already fixed the result, so clearing videoFileData
                        ' here only drops the local reference.
                        videoFileData.ForEach(Sub(s) File.Delete(s))
                        videoFileData = Nothing
                    End If
                End If
            Catch ex As Exception
                LogException(ex)
            End Try

            ' The crypto helper is disposed on every path, including early returns.
            If crypto IsNot Nothing Then
                crypto.Dispose()
            End If
        End Try

        Return videoFileData
    End Function

    ''' <summary>
    ''' Streams srcFilePath into destFilePath in 64 KiB chunks and updates Me.Value with the
    ''' percentage copied after each chunk. It returns False when isStopped is seen between chunks,
    ''' leaving a partial destination, and True once the whole length is written. With
    ''' deleteDestFile False an existing destination raises IOException; with True, FileMode.Create
    ''' overwrites it.
    ''' </summary>
    Private Function CopyFileWithProgressUpdate(srcFilePath As String, destFilePath As String, deleteDestFile As Boolean) As Boolean
        If Not deleteDestFile AndAlso File.Exists(destFilePath) Then
            Throw New IOException(destFilePath & " already exists.")
        End If

        If Not Directory.Exists(Path.GetDirectoryName(destFilePath)) Then
            Directory.CreateDirectory(Path.GetDirectoryName(destFilePath))
        End If

        ' FileShare.ReadWrite lets the source be opened even while another process holds it open
        ' for writing.
        Using srcStream As New FileStream(srcFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using srcReader As New BinaryReader(srcStream)
                Dim fileLen As Long = srcStream.Length
                Dim fileData As Byte() = Nothing

                fileData = New Byte(&H10000) {}

                'To copy the video file to Video Editor Data Folder
                Using destStream As New FileStream(destFilePath, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim totalLength As Long = 0

                    While totalLength < fileLen
                        If isStopped Then
                            Return False
                        End If

                        ' Full 65536-byte chunks are copied while at least that much remains, and
                        ' the tail is read at its exact size. A 200000-byte file therefore takes
                        ' three full chunks (196608 bytes) and a final 3392-byte chunk.
                        If (fileLen - totalLength >= &H10000) Then
                            fileData = srcReader.ReadBytes(&H10000)
                            destStream.Write(fileData, 0, &H10000)
                            totalLength += &H10000
                        Else
                            fileData = srcReader.ReadBytes(CType((fileLen - totalLength), Integer))
                            destStream.Write(fileData, 0, CType((fileLen - totalLength), Integer))
                            totalLength = fileLen
                        End If

                        If fileLen > 0 Then
                            ' The percentage is computed in floating point and rounded: after the
                            ' first chunk of that 200000-byte file, 65536 * 100 / 200000 = 32.768
                            ' becomes 33. An empty file never enters the loop, and the guard keeps
                            ' the division from using zero.
                            Me.Value = CType((totalLength * 100 / fileLen), Integer)
                        End If
                    End While
                End Using
            End Using
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Checks that the chosen chapters can be merged, collects their file names into fileNames, and
    ''' returns a status code. 0 means every chapter file is present; 4 means every chapter is
    ''' marked deleted and has a checksum, and the checksums are collected instead. 1 means an
    ''' unsupported extension, 2 mixed extensions, 5 a deleted chapter without a checksum, 6 a mix
    ''' of deleted and present chapters, 3 a null package and -1 an exception. The first failing
    ''' chapter ends the scan, so fileNames may keep entries for earlier chapters.
    ''' </summary>
    Private Function ValidateVideoChapters(clkPkg As ClkPackage,
                                           videoChapterIds As List(Of Integer),
                                           ByRef fileNames As List(Of String)) As Integer
        LnLog("ValidateVideoChapters...")

        Dim validCode As Integer = 0
        Dim lastVideoExt As String = Nothing
        Dim isChapterDeleted As Nullable(Of Boolean) = Nothing

        'Log
        videoChapterIds.ForEach(Sub(s) Log("chapter id: " & s.ToString()))
        ' fileNames is enumerated for logging before the Try, so callers must pass a list rather
        ' than Nothing.
        fileNames.ForEach(Sub(s) Log("fileName: " & s))

        Try
            If clkPkg IsNot Nothing Then
                For Each video_Chapter_Id As Integer In videoChapterIds
                    Dim chapterVideoFileExt As String = GetChapterVideoExtension(clkPkg, video_Chapter_Id)

                    ' And binds tighter than OrElse, so .wmv, .avi and .mp4 are accepted for any
                    ' number of chapters. Other formats pass only when exactly one chapter is
                    ' selected and IsValidCVVideo accepts them. The comparisons ignore case, so
                    ' .MP4 matches .mp4.
                    If (String.Compare(chapterVideoFileExt, ".wmv", True) = 0 OrElse
                        String.Compare(chapterVideoFileExt, ".avi", True) = 0 OrElse
                        String.Compare(chapterVideoFileExt, ".mp4", True) = 0 OrElse
                        videoChapterIds.Count = 1 And DigitalVideoRecorder.PlaybackInfo.IsValidCVVideo(chapterVideoFileExt)) Then
                        ' The first accepted chapter fixes the extension that every later chapter
                        ' must match.
                        If lastVideoExt Is Nothing Then
                            lastVideoExt = chapterVideoFileExt
                        End If

                        If String.Compare(chapterVideoFileExt, lastVideoExt, True) <> 0 Then
                            'Currently only support chapter video in single file format
                            validCode = 2
                            Exit For
                        Else
                            Dim chapterChecksum As String = Nothing
                            Dim chapterDeleted As Boolean = IsChapterFileDeleted(clkPkg, video_Chapter_Id, chapterChecksum)

                            'LOG
                            Log(video_Chapter_Id & ", chapterDeleted: " & chapterDeleted.ToString())

                            ' Likewise, the first chapter fixes whether all chapters are expected
                            ' to be deleted or present; the Nullable stays Nothing until then.
                            If isChapterDeleted Is Nothing Then
                                isChapterDeleted = chapterDeleted
                            End If

                            If isChapterDeleted <> chapterDeleted Then
                                validCode = 6
                                Exit For
                            Else
                                If chapterDeleted Then
                                    'If the chapter files for the selected chapters have been deleted
                                    'then check the chapter source checksum for output file path
                                    If String.IsNullOrEmpty(chapterChecksum) Then
                                        validCode = 5
                                        Exit For
                                    Else
                                        ' Code 4 is provisional: a later chapter can still replace
                                        ' it with 5 or 6 and end the scan.
                                        validCode = 4
                                        If fileNames IsNot Nothing Then
                                            fileNames.Add(chapterChecksum)
                                        End If
                                    End If
                                Else
                                    ' Present chapters are named by ID plus extension, so chapter
                                    ' 12 with .mp4 gives 12.mp4, the form LoadSelectedChapters
                                    ' looks up in the library Files folder.
                                    Dim fileName As String = String.Format("{0}{1}", video_Chapter_Id.ToString(), chapterVideoFileExt)

                                    'LOG
                                    Log("videoFileName: " & fileName)

                                    If fileNames IsNot Nothing Then
                                        fileNames.Add(fileName)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        'Currently only support chapter video in single file format
                        validCode = 1
                        Exit For
                    End If
                Next
            Else
                validCode = 3
            End If
        Catch ex As Exception
            validCode = -1
            ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, "Error occurred while validating the video chapters.", "{F1EF8EB6-0FFA-4CCD-96F3-175CCD27A7BC}")
        End Try
        Return validCode
    End Function

    ''' <summary>
    ''' Treats a chapter as deleted when its FileStatus has the 16 bit or the 1 bit set: a status of
    ''' 17 or 1 gives True, and 2 gives False. Only then is chapterChecksum taken from the chapter.
    ''' Otherwise, and for a missing chapter or a null package, it stays Nothing and the result is
    ''' False.
    ''' </summary>
    Private Function IsChapterFileDeleted(clkPkg As ClkPackage, chapterId As Integer, ByRef chapterChecksum As String) As Boolean
        Dim result As Boolean = False
        Try
            chapterChecksum = Nothing
            If clkPkg IsNot Nothing AndAlso clkPkg.Chapters IsNot Nothing Then
                Dim foundChapter As Chapter = (From videoChapter In clkPkg.Chapters
                                               Where videoChapter.ID = chapterId).FirstOrDefault

                If foundChapter IsNot Nothing Then
                    If (foundChapter.FileStatus And 16) > 0 OrElse
                        (foundChapter.FileStatus And 1) > 0 Then
                        result = True
                        chapterChecksum = foundChapter.Checksum
                    End If
                End If
            End If
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{7C086263-63BA-4C83-B19F-BE939B829082}")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the Extension of the first chapter with the given ID. It returns Nothing when no
    ''' chapter matches or the package is null. It also returns Nothing when enumerating the
    ''' chapters throws, after logging the exception.
    ''' </summary>
    Private Function GetChapterVideoExtension(clkPkg As ClkPackage, chapterId As Integer) As String
        Dim result As String = Nothing
        Try
            If clkPkg IsNot Nothing Then
                For Each videoChapter As Chapter In clkPkg.Chapters
                    If videoChapter.ID = chapterId Then
                        result = videoChapter.Extension
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{42DC6EE7-2E79-4CDE-B43B-9169F44E7034}")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' The package is created before the read, so if ReadLibraryRecord fails, the error is logged
    ''' and that object is still returned. Nothing comes back only when getting the data source
    ''' service throws.
    ''' </summary>
    Private Function LoadClkPackageData(recordId As Integer) As ClkPackage
        Dim clkPkg As ClkPackage = Nothing
        Try
            Dim dataSource As DirectLibraryDataSource = Me.GetService(Of DirectLibraryDataSource)()

            clkPkg = New ClkPackage
            clkPkg.ReadLibraryRecord(recordId, dataSource)
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, "Error occurred while loading the CLK package.", "{D482DD19-3B9C-4057-9957-5A9302812089}")
        End Try
        Return clkPkg
    End Function

    ''' <summary>
    ''' Collects chapter IDs for video packages and audio item IDs for audio packages; any other
    ''' package type yields an empty list. clkPkg and the collection it uses must not be Nothing.
    ''' </summary>
    Private Function GetSelectedChapterIds(clkPkg As ClkPackage) As List(Of Integer)
        Dim videoChapterIds As New List(Of Integer)

        If clkPkg.Package_Type = ClkPackage.ObjectType.Video Then
            clkPkg.Chapters.ForEach(Sub(chapterItem) videoChapterIds.Add(chapterItem.ID))
        ElseIf clkPkg.Package_Type = ClkPackage.ObjectType.Audio Then
            clkPkg.Audios.ForEach(Sub(audioItem) videoChapterIds.Add(audioItem.ID))
        End If

        Return videoChapterIds
    End Function

    ''' <summary>
    ''' A call from another thread is re-run synchronously on the UI thread through Invoke, because
    ''' the binding list and grid belong to that thread. After the removal, the grid is rebound
    ''' first and check states are synced afterwards, because rebinding recreates the rows.
    ''' </summary>
    Public Sub RemoveAVideo(ByVal item As CVVideoBinding)
        If Me.InvokeRequired Then
            Dim d As New MethodInvoker(Of CVVideoBinding)(AddressOf Me.RemoveAVideo)
            Me.Invoke(d, New Object() {item})
        Else
            VideoBindingList.Remove(item)
            UpdateDataGridViewVideos()
            SyncDataGridViewItemsCheckedState()
        End If
    End Sub

    ''' <summary>
    ''' Clearing DataSource before assigning it again forces a full rebind even when
    ''' VideoBindingList is the same instance, so removed items leave the grid. The title column is
    ''' then pointed at the VideoTitle property, with layout suspended across the whole rebind.
    ''' </summary>
    Private Sub UpdateDataGridViewVideos()
        Me.dgvVideos.SuspendLayout()
        Dim columnToDisplay As String = "VideoTitle"
        Me.dgvVideos.DataSource = Nothing
        Me.dgvVideos.DataSource = VideoBindingList
        Me.dgvVideos.Columns("videoTitleColumn").DataPropertyName = columnToDisplay
        Me.dgvVideos.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Rebuilds the video list from the library. It clears contentNodeList, loads categories,
    ''' builds a fresh VideoBindingList with AddVideos starting at 0 and rebinds the grid. It then
    ''' enables the select-all and select-none buttons and stores the video and image-collection
    ''' counts for those categories. Off the UI thread the call is re-invoked there, and a failure
    ''' is logged, leaving anything not yet updated as it was.
    ''' </summary>
    Public Sub RefreshVideos(ByVal datasource As DirectLibraryDataSource)
        ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(Nothing, "RefreshVideos...", "")
        ' refresh the video lists 

        If Me.InvokeRequired Then
            Dim d As New MethodInvoker(Of DirectLibraryDataSource)(AddressOf Me.RefreshVideos)
            Me.Invoke(d, New Object() {datasource})
        Else
            Try
                contentNodeList.Clear()

                ' DoEvents handles pending window messages so the form can repaint after the list
                ' is cleared and before the library queries run.
                Application.DoEvents()

                Dim categories = datasource.GetLibraryCategoryList(Of CvCategory)()
                VideoBindingList = AddVideos(0, datasource, categories)

                UpdateDataGridViewVideos()

                CvUiUtil.UpdateControlEnableStatus(Me.RdButtonSelectAll, True)
                CvUiUtil.UpdateControlEnableStatus(Me.RdButtonSelectNone, True)

                availableVideos = datasource.GetRecordCount(categories, ClkPackage.ObjectType.Video)
                ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(Nothing, "availableVideos: " & availableVideos.ToString(), "")

                availableImageCollections = datasource.GetRecordCount(categories, ClkPackage.ObjectType.ImageCollection)
                ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(Nothing, "availableImageCollections: " & availableImageCollections.ToString(), "")

            Catch ex As Exception
                ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{5BD5ED55-3A37-4040-AC19-92498A91A1A2}")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Looks under the current user's AppCompatFlags\Layers key, where Windows keeps per-program
    ''' compatibility settings, for a value named by this executable's path. A non-empty value
    ''' yields the suffix " (Compatibility Mode)"; a missing key or empty value yields an empty
    ''' string.
    ''' </summary>
    Private Function GetCompatibilityModeText()
        Dim hasCompatibilityLayer As Boolean = False
        Dim compatibleLayers As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers")

        If compatibleLayers IsNot Nothing Then
            hasCompatibilityLayer = Not String.IsNullOrEmpty(compatibleLayers.GetValue(Application.ExecutablePath))
            compatibleLayers.Close()
        End If

        Return IIf(hasCompatibilityLayer, " (Compatibility Mode)", String.Empty)
    End Function

    ''' <summary>
    ''' A Nothing data source refreshes the counts directly, and any other source refreshes them
    ''' through its cache. Exceptions are shown in full in a message box rather than logged.
    ''' </summary>
    Private Sub CountVideos(ByVal datasource As DirectLibraryDataSource)
        Try
            If datasource Is Nothing Then
                Me.RefreshRecordCount_Direct()
            Else
                Me.RefreshRecordCount_Cache(datasource)
            End If
        Catch ex As Exception
            ShowMessageBox(ex.ToString, MsgBoxStyle.OkOnly, "ElvaRia Chapter Concatenator")
        End Try
    End Sub

End Class
