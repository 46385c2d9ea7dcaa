' Counts library records by object type and merges selected chapters of a library video into one
' chapter. The two RefreshRecordCount methods write the same shared MainForm counters, one from
' direct SQL and one from the data source, and both subtract InvalidVideos from the video count.
' LoadSelectedChaptersFromLocalCache produces decrypted .mp4 copies of cached chapter files, and
' LoadSrtFiles queues per-chapter subtitle info in chapter order. AddVideoChapters then registers
' the merged file as a new chapter row, copies and encrypts it into the data folder, and may
' re-add later chapters with shifted numbers. It then marks the grid row as merged and removes it.
Imports System.Collections.ObjectModel
Imports System.Data.OleDb
Imports System.IO
Imports System.Threading

Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.Components.MediaEditor.Exchange
Imports ElvaRia.Components.MediaEditor.Srt
Imports OBLETRA.DatabaseManager.CV.CvDb
Imports OBLETRA.DatabaseManager.CV.Enums.VideoStitcher
Imports ElvaRia.Data.Local
Imports ElvaRiaPackageUtil
Imports ElvaRiaPackageUtil.Log
Imports ElvaRiaPackageUtil.CvdbRecord
Imports ElvaRia.VideoStitcher

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IProgressMonitor, IServiceProvider

    ''' <summary>
    ''' Runs three count queries over one open connection. Each query has its own Try, so a failing
    ''' query is logged and leaves only its own counter at its previous value while the other two
    ''' still run. The outer Try has no Catch, so an exception from creating or opening the
    ''' connection goes to the caller after Finally runs.
    ''' </summary>
    Private Sub RefreshRecordCount_Direct()
        Dim conn As OleDbConnection = Nothing
        Try
            Dim db As New Database
            conn = db.GetConnection
            conn.Open()

            'Refresh available videos
            Try
                ' Worked example: if the query counts 120 rows and InvalidVideos holds 5 entries,
                ' availableVideos becomes 115.
                Dim objecttypesql As String = "SELECT COUNT(ID) FROM CV_Videos WHERE ObjectTypeID=1;"
                Using tmpcmd As New OleDbCommand(objecttypesql, conn)
                    tmpcmd.CommandTimeout = 30
                    ' The scalar is parsed through ToString, so the count is accepted whichever
                    ' numeric type the provider returns. If the value is Nothing or cannot be
                    ' parsed, the counter is not touched.
                    Dim tmpscalar = tmpcmd.ExecuteScalar
                    Dim totalrecord As Integer = 0
                    If tmpscalar IsNot Nothing Then
                        If Integer.TryParse(tmpscalar.ToString, totalrecord) Then
                            'We deduct number of invalid videos from total
                            MainForm.availableVideos = totalrecord - InvalidVideos.Count
                        End If
                    End If
                End Using
            Catch ex As Exception
                ' Logging is the only reaction, so the UI keeps showing the last successful count.
                ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{0174C982-051E-4576-A089-EC5771FE05A9}")
            End Try

            'Refresh available audio objects
            Try
                Dim objecttypesql As String = "SELECT COUNT(ID) FROM CV_Videos WHERE ObjectTypeID=3;"
                Using tmpcmd As New OleDbCommand(objecttypesql, conn)
                    tmpcmd.CommandTimeout = 30
                    Dim tmpscalar = tmpcmd.ExecuteScalar
                    Dim totalrecord As Integer = 0
                    If tmpscalar IsNot Nothing Then
                        If Integer.TryParse(tmpscalar.ToString, totalrecord) Then
                            MainForm.availableAudioObjects = totalrecord
                        End If
                    End If
                End Using
            Catch ex As Exception
                ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{75F2DF20-41BA-4B71-8918-9D0B63A61431}")
            End Try

            'Refresh available image collection objects
            Try
                Dim objecttypesql As String = "SELECT COUNT(ID) FROM CV_Videos WHERE ObjectTypeID=4;"
                Using tmpcmd As New OleDbCommand(objecttypesql, conn)
                    tmpcmd.CommandTimeout = 30
                    Dim tmpscalar = tmpcmd.ExecuteScalar
                    Dim totalrecord As Integer = 0
                    If tmpscalar IsNot Nothing Then
                        If Integer.TryParse(tmpscalar.ToString, totalrecord) Then
                            MainForm.availableImageCollections = totalrecord
                        End If
                    End If
                End Using
            Catch ex As Exception
                ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{32F35BFA-2444-4CC4-8FD2-5F338A509532}")
            End Try

        Finally
            ' conn is Nothing only when GetConnection failed. If Open failed, Close still runs on
            ' the unopened connection.
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
    End Sub

#Region "Protected Methods - Main Window."

    ''' <summary>
    ''' Replaces the selected chapters of record recordId with the single merged file. The new
    ''' chapter row is created first because its ID names the stored file. When ignoreReplace is
    ''' True, chapters of oldVideoClkPkg numbered after the merge point are re-added with shifted
    ''' numbers; otherwise the data source only re-sorts chapter order. On success the grid row is
    ''' marked MergeSuccess and removed from the list still to merge.
    ''' </summary>
    Private Sub AddVideoChapters(ByVal recordId As Integer, ByVal oldVideoClkPkg As ElvaRiaPackageUtil.ClkPackage, _
                               ByVal mergedVideo As ExternalVideoFile, _
                               ByVal selectedChaptersForMerging As List(Of ElvaRiaPackageUtil.ClkPackage.Chapter), _
                               ByVal ignoreReplace As Boolean)

        Dim cvDataSource As ElvaRia.Data.Local.DirectLibraryDataSource = Me.GetService(Of ElvaRia.Data.Local.DirectLibraryDataSource)()
        Dim clkCalculator As New ElvaRiaPackageUtil.CvCalculator()
        Dim fileCopier As New ElvaRiaPackageUtil.CvFileCopier()
        Dim crpt As New ElvaRiaPackageUtil.CvCrypto()
        Dim newVideoClkPkg As New ElvaRiaPackageUtil.ClkPackage

        ' These defaults are what is stored unless the Try below overwrites them; the title of the
        ' merged chapter is always this fixed text.
        Dim newChapterNumber As Integer = 1
        Dim newChapterTitle As String = "Merged Chapter"
        Dim permission As Integer = 0
        Dim newChapterChecksum As String = Nothing
        Dim newChapterID As Integer = 0

        Try
            ' selectedChaptersForMerging must hold at least one chapter. First throws on an
            ' empty list and the outer handler only logs it, so nothing is recorded. The merged
            ' chapter takes over the number of the first selected chapter.
            newChapterNumber = selectedChaptersForMerging.First.Number
            ' The permission comes from a freshly constructed package object, not from
            ' oldVideoClkPkg or the selected chapters.
            permission = newVideoClkPkg.PermissionValue
            ' The checksum is computed on the merged source file, before the copy below is
            ' encrypted.
            newChapterChecksum = clkCalculator.MD5CalcFile(mergedVideo.FullFilePath)

            ' The last two arguments sit where the re-added chapters below pass their subtitle
            ' flag and file status, so the merged chapter is stored with zero for both.
            newChapterID = cvDataSource.AddVideoChapter(recordId, newChapterNumber, mergedVideo.VideoDuration, _
                                                        newChapterTitle, mergedVideo.FileExtension, _
                                                        mergedVideo.FileSize, permission, newChapterChecksum, 0, 0)
            Try
                ' DataPath is concatenated directly, so it must end with a separator. Example:
                ' DataPath "D:\Lib\", ID 57 and extension ".mp4" give "D:\Lib\Files\57.mp4".
                Dim newChapterDestPath As String = String.Format("{0}Files\{1}{2}", DataPath, newChapterID, mergedVideo.FileExtension)
                ' True lets the copy overwrite an existing file of the same ID name.
                fileCopier.CopyFile(mergedVideo.FullFilePath, newChapterDestPath, True)

                'Encrypt the new video
                If File.Exists(newChapterDestPath) = True Then
                    crpt.EncryptFile(newChapterDestPath)
                Else
                    Throw New IOException("Cannot copy file to ElvaRia: " & newChapterDestPath)
                End If
                ' A failed copy or encryption is shown and ends here, so the video is not marked merged.
            Catch ex As UnauthorizedAccessException
                ' VB uses the first matching Catch, so FileNotFoundException and
                ' DirectoryNotFoundException must stay above IOException, from which they derive.
                ' Return still runs both Finally blocks, so the helpers are disposed.
                ShowMessageBox(String.Format("The current user account does not have permission to write to ElvaRia video folder:{0}{0}{1}Files\{0}{0}" &
                                      "Please ensure that the current user can read and write to this folder and then try again.", _
                           vbNewLine, DataPath), vbExclamation, Me.Text)
                Return
            Catch ex As DirectoryNotFoundException
                ShowMessageBox("ElvaRia binary data directory could not be located at the following path:" + vbCrLf + vbCrLf + _
                       DataPath + "Files\" + vbCrLf + vbCrLf + _
                       "Please ensure that this folder can be accessed and then try again.", _
                   vbExclamation, Me.Text)
                Return
            Catch ex As FileNotFoundException
                ShowMessageBox(String.Format("An error has occurred whilst trying to locate the following video file:{0}{0}{1}",
                                      vbNewLine, ex.FileName), vbExclamation, Me.Text)
                Return
            Catch ex As IOException
                ShowMessageBox("An I/O error has occurred whilst transferring the compressed video to ElvaRia file system. Error: -1511" & _
                        String.Format("{0}{0}Please try again.{0}{0}For more information please visit http://{1}/support/", _
                        vbCr, ElvaRia.Resources.LocalWebSite), _
                        MsgBoxStyle.Critical, Me.Text)
                Return
            Catch ex As Exception
                ShowMessageBox("An error has occurred whilst copying the video chapter to your file system. Error: -1511" & _
                        String.Format("{0}{0}Please restart {1} and try again.{0}{0}For more information please visit http://{2}",
                                      vbCr, "ElvaRia Chapter Concatenator", ElvaRia.Resources.LocalWebSite), _
                        MsgBoxStyle.Critical, Me.Text)
                Return
            Finally
                ' Pumps pending window messages between the long file steps so the form keeps
                ' repainting.
                Application.DoEvents()
            End Try

            ' True: the old chapters after the merge point are written again as new rows. False:
            ' the existing rows are kept and only their order is repaired.
            If ignoreReplace Then
                ' The query is deferred and runs when the For Each enumerates it. Contains goes
                ' through ICollection, so a chapter is excluded by the Chapter type's own equality
                ' against the selected list.
                If oldVideoClkPkg IsNot Nothing AndAlso oldVideoClkPkg.Chapters IsNot Nothing Then
                    'Find all chapters that have attachment file number higher than the 1st merged chapter
                    Dim subsequentChapters = From c As ClkPackage.Chapter In oldVideoClkPkg.Chapters _
                                                Where c.Number > newChapterNumber _
                                                      AndAlso _
                                                      Not DirectCast(selectedChaptersForMerging, ICollection(Of ClkPackage.Chapter)).Contains(c)

                    If subsequentChapters IsNot Nothing Then
                        Dim chapterNumber As Integer = 1
                        Dim subtitleDirPath As String = Path.Combine(MainForm.DataPath, "Subtitles\")

                        For Each oldVideoChapter In subsequentChapters
                            Try
                                ' Worked example: chapters 3, 4 and 5 are merged (count 3,
                                ' newChapterNumber 3). Old chapter 6 becomes 6 - 3 + 1 = 4, and
                                ' old chapter 7 becomes 5, closing the gap after the merged
                                ' chapter 3.
                                If oldVideoChapter.Number < newChapterNumber Then
                                    'Use original chapter number if the chapter number is lower than the 1st merged chapter
                                    chapterNumber = oldVideoChapter.Number
                                Else
                                    'Calculate chapter number by substracting the number of re-stitched chapters from original chapter number
                                    '+1, as the first merged chapter is already replaced by exsting one
                                    chapterNumber = oldVideoChapter.Number - selectedChaptersForMerging.Count + 1
                                End If

                                ' Each re-added chapter gets a new row carrying the old time,
                                ' title, extension, size, permission, checksum and status. Its new
                                ' ID, not the old one, names its video and subtitle files.
                                Dim newChapterRecId As Integer = cvDataSource.AddVideoChapter(recordId, chapterNumber,
                                                                                              oldVideoChapter.Time,
                                                                                              oldVideoChapter.Title,
                                                                                              oldVideoChapter.Extension,
                                                                                              oldVideoChapter.Size,
                                                                                              oldVideoChapter.Permission,
                                                                                              oldVideoChapter.Checksum,
                                                                                              Convert.ToInt32(oldVideoChapter.SubtitleAvailable),
                                                                                              oldVideoChapter.FileStatus
                                        )

                                ' A file is copied when the status is Clear or the Cached flag bit
                                ' is not set. Chapters flagged as cached get a database row but no
                                ' file under Files.
                                If oldVideoChapter.FileStatus = ClkPackage.ChapterFileStatus.eFileStatus_Clear OrElse (oldVideoChapter.FileStatus And ClkPackage.ChapterFileStatus.eFileStatus_Cached) = 0 Then
                                    'Copy the file to the first detination folder if the file has not been marked as cached/temp only file
                                    Dim destVideoFilePath As String = String.Format("{0}Files\{1}{2}", DataPath, newChapterRecId, oldVideoChapter.Extension)
                                    ' The old file is copied as is, so the carried-over checksum
                                    ' and encryption state still match it.
                                    fileCopier.CopyFile(oldVideoChapter.Path, destVideoFilePath, True)
                                    'No file adjustment or encryption is needed as these files are already in the required state
                                End If

                                ' Example: new row ID 58 with a subtitle gives
                                ' DataPath\Subtitles\58.srt.
                                If oldVideoChapter.SubtitleAvailable = True Then
                                    Dim subtitleFileName As String = String.Format("{0}.srt", newChapterRecId.ToString())
                                    Dim destSubtitleFilePath As String = Path.Combine(subtitleDirPath, subtitleFileName)
                                    fileCopier.CopyFile(oldVideoChapter.SubtitleFile.Path, destSubtitleFilePath, True)
                                End If
                            Catch ex As UnauthorizedAccessException
                                ' Unlike the merged-chapter handlers, these leave only the loop
                                ' with Exit For. Chapters added before the failure stay in the
                                ' database, later ones are skipped, and execution still goes on to
                                ' mark the video merged.
                                ShowMessageBox(String.Format("The current user account does not have permission to write to ElvaRia video folder:{0}{0}{1}Files\{0}{0}" &
                                                      "Please ensure that the current user can read and write to this folder and then try again.", _
                                           vbNewLine, DataPath), vbExclamation, Me.Text)
                                Exit For
                            Catch ex As DirectoryNotFoundException
                                ShowMessageBox("ElvaRia binary data directory could not be located at the following path:" + vbCrLf + vbCrLf + _
                                       DataPath + "Files\" + vbCrLf + vbCrLf + _
                                       "Please ensure that this folder can be accessed and then try again.", _
                                   vbExclamation, Me.Text)
                                Exit For
                            Catch ex As FileNotFoundException
                                ShowMessageBox(String.Format("An error has occurred whilst trying to locate the following video file:{0}{0}{1}",
                                                      vbNewLine, ex.FileName), vbExclamation, Me.Text)
                                Exit For
                            Catch ex As IOException
                                ShowMessageBox("An I/O error has occurred whilst transferring the compressed video to ElvaRia file system. Error: -1511" & _
                                        String.Format("{0}{0}Please try again.{0}{0}For more information please visit http://{1}/support/", _
                                        vbCr, ElvaRia.Resources.LocalWebSite), _
                                        MsgBoxStyle.Critical, Me.Text)
                                Exit For
                            Catch ex As Exception
                                ShowMessageBox("An error has occurred whilst copying the video chapter to your file system. Error: -1511" & _
                                        String.Format("{0}{0}Please restart {1} and try again.{0}{0}For more information please visit http://{2}",
                                                      vbCr, "ElvaRia Chapter Concatenator", ElvaRia.Resources.LocalWebSite), _
                                        MsgBoxStyle.Critical, Me.Text)
                                Exit For
                            Finally
                                Application.DoEvents()
                            End Try
                        Next
                    End If
                End If
            Else
                ' DoesNeedToSortVideoChapterOrder is asked first, so SortVideoChapterOrder runs
                ' only when the data source reports an ordering problem.
                If cvDataSource.DoesNeedToSortVideoChapterOrder(recordId) Then
                    cvDataSource.SortVideoChapterOrder(recordId)
                End If
            End If

            ' Every row's bound item is cast to CVVideoBinding. If no row has recordId,
            ' FirstOrDefault gives Nothing, so reading DataBoundItem throws and the outer handler
            ' logs it without marking or removing anything.
            Dim vidbinding As CVVideoBinding = Me.dgvVideos.Rows.Cast(Of DataGridViewRow).
                                                FirstOrDefault(Function(r) CType(r.DataBoundItem, CVVideoBinding).VideoObj.ID = recordId).DataBoundItem()
            vidbinding.MergeStatus = MergeStates.MergeSuccess

            'Reload record
            newVideoClkPkg.ReadLibraryRecord(recordId, cvDataSource)

            Dim existingDataSet As New CvdbRecord
            cvDataSource.LoadRecordMainInfo(recordId, existingDataSet)

            ' The merged count and labels change only when the reloaded package has a chapter
            ' list. In that case the binding is removed before the remaining-count label is
            ' recomputed, so the label excludes this video.
            If newVideoClkPkg IsNot Nothing AndAlso newVideoClkPkg.Chapters IsNot Nothing Then

                ' numberOfVideoMerged is kept across calls and only ever grows here.
                numberOfVideoMerged += 1
                CvUiUtil.UpdateControlText(Me.lblVideoNumberMergedValue, numberOfVideoMerged.ToString())

                RemoveAVideo(vidbinding)

                CvUiUtil.UpdateControlText(Me.lblVideoNumberToMergeValue, Me.GetNumberOfVideosToConvert().ToString())
                'Then update the status text
                OBLETRA.Utility.CV247Utility.Instance.UpdateComponentRefresh(Me)
            End If
        Catch ex As ThreadAbortException
            ' A thread abort is rethrown so the general handler below does not swallow it.
            Throw ex
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, "Error occurred while adding video chapters.", "{4FCE8A81-AA1E-457A-A08C-C1BD40D9B428}")
        Finally
            ' Runs on every path, including the early Returns in the copy handlers, so each helper
            ' created at the top is disposed exactly once.
            If newVideoClkPkg IsNot Nothing Then
                newVideoClkPkg.Dispose()
            End If
            If clkCalculator IsNot Nothing Then
                clkCalculator.Dispose()
            End If
            If fileCopier IsNot Nothing Then
                fileCopier.Dispose()
            End If
            If crpt IsNot Nothing Then
                crpt.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Add video in Date source to the collection
    ''' </summary>
    ''' <param name="parentID"></param>
    ''' <param name="datasource">ElvaRia.Data.Local.ILibraryDataSource</param>
    ''' <param name="categoryList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AddVideos(parentID As String, datasource As ElvaRia.Data.Local.ILibraryDataSource, categoryList As Dictionary(Of Integer, CvCategory)) As List(Of CVVideoBinding)
        Dim result As New List(Of CVVideoBinding)
        ' parentID goes through CInt, so a non-numeric string throws InvalidCastException to the
        ' caller.
        LibraryDataSourceQueryExtension.GetChildCategories(datasource, categoryList, CInt(parentID)).ForEach(
            Sub(c)
            End Sub
        )

        Dim records As List(Of CvdbRecord) = LibraryDataSourceQueryExtension.GetRecordList(datasource, CInt(parentID), ElvaRiaPackageUtil.ClkPackage.ObjectType.Video)
        If Not IsNothing(records) Then
            records.ForEach(
                Sub(r)
                End Sub
            )
            Application.DoEvents()
        End If
        Return result
    End Function

    ''' <summary>
    ''' Fills the same three shared counters as RefreshRecordCount_Direct, but takes the counts from
    ''' the data source's category list instead of SQL. There is no Try, so a failing count call
    ''' leaves all three counters unchanged and reaches the caller. The video count subtracts
    ''' InvalidVideos in the same way.
    ''' </summary>
    Private Sub RefreshRecordCount_Cache(ByVal datasource As DirectLibraryDataSource)
        Dim c = datasource.GetLibraryCategoryList(Of CvCategory)

        Dim numOfVideos As Integer = LibraryDataSourceQueryExtension.GetRecordCount(datasource, c, ClkPackage.ObjectType.Video)
        Dim numOfAudios As Integer = LibraryDataSourceQueryExtension.GetRecordCount(datasource, c, ClkPackage.ObjectType.Audio)
        Dim numOfImages As Integer = LibraryDataSourceQueryExtension.GetRecordCount(datasource, c, ClkPackage.ObjectType.Image)

        MainForm.availableVideos = numOfVideos - Me.InvalidVideos.Count
        MainForm.availableAudioObjects = numOfAudios
        MainForm.availableImageCollections = numOfImages
    End Sub

    ''' <summary>
    ''' Copy the srt files of the chapters to the local cache and queue the subtitle info of each chapter.
    ''' </summary>
    ''' <param name="selectedChapters"></param>
    ''' <param name="srtInfoList"></param>
    ''' <returns>Return true if srt files are loaded successfully</returns>
    ''' <remarks></remarks>
    Private Function LoadSrtFiles(selectedChapters As List(Of ClkPackage.Chapter), _
                                  ByRef srtInfoList As Queue(Of ChapterSrtInfo)) As Boolean
        ' result turns True once any subtitle file is copied and never goes back to False. Every
        ' non-Nothing chapter adds exactly one entry to srtInfoList, in chapter order, so a
        ' consumer can pair entries with chapters by dequeuing. A Nothing srtInfoList still gets
        ' the copies made but receives nothing.
        Dim result As Boolean = False
        Dim fileCopier As CvFileCopier = Nothing
        Dim srtCahcheDir As String = Nothing
        Dim srtCahceDestPath As String = Nothing

        If selectedChapters IsNot Nothing Then

            fileCopier = New CvFileCopier()

            ' 1 - validate cache folder path
            srtCahcheDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElvaRia\VideoEditor")
            ' The cache folder lives under the machine-wide CommonApplicationData folder. Errors
            ' from CreateDirectory are not caught and reach the caller.
            If Directory.Exists(srtCahcheDir) = False Then
                Directory.CreateDirectory(srtCahcheDir)
            End If

            For Each chapter In selectedChapters
                If chapter Is Nothing Then
                    Continue For
                End If
                Dim srtInfo As New ChapterSrtInfo()
                srtInfo.ChapterDuration = chapter.Time
                srtInfo.SrtAvailable = chapter.SubtitleAvailable

                ' Or evaluates both sides, but the right side re-checks for Nothing, so neither
                ' side can fail. A chapter without a subtitle path is still queued, marked
                ' unavailable, to keep the queue aligned with the chapter list.
                If chapter.SubtitleFile Is Nothing Or
                   (chapter.SubtitleFile IsNot Nothing AndAlso String.IsNullOrEmpty(chapter.SubtitleFile.Path)) Then
                    srtInfo.SrtAvailable = False
                    If srtInfoList IsNot Nothing Then
                        srtInfoList.Enqueue(srtInfo)
                    End If
                    Continue For
                End If

                If fileCopier IsNot Nothing Then
                    Dim srtFileName As String = Path.GetFileName(chapter.SubtitleFile.Path)
                    ' The cache keeps the source file name. Two chapters whose subtitle files
                    ' share a name therefore map to the same cache path, and the later copy
                    ' overwrites the earlier one.
                    srtCahceDestPath = Path.Combine(srtCahcheDir, srtFileName)

                    Try
                        ' 2 -copy SRT file from CLK to cache store
                        fileCopier.CopyFile(chapter.SubtitleFile.Path, srtCahceDestPath, True)
                        ' SrtAvailable is reset from the copy outcome, overriding the chapter's
                        ' own flag set above.
                        srtInfo.SrtAvailable = True
                        srtInfo.SrtFilePath = srtCahceDestPath
                        result = True
                    Catch ex As Exception
                        ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{0D6A68D3-B739-4A3E-B172-87D15CCA7CB6}")
                        ' A failed copy is logged and still queued as unavailable; it does not
                        ' reset result.
                        srtInfo.SrtAvailable = False
                    End Try

                    ' 3 - set the infor into queue
                    If srtInfoList IsNot Nothing Then
                        srtInfoList.Enqueue(srtInfo)
                    End If
                End If
            Next
        End If
        Return result
    End Function

    ' Utility functions
    Private Function LoadSelectedChaptersFromLocalCache(targetDirPath As String, videoLocalCacheFileList As List(Of String)) As List(Of String)
        ' Returns the decrypted copies in input order. It returns Nothing when stopped, when
        ' targetDirPath is empty, or after any failure, in which case the copies already made are
        ' deleted. It returns an empty list when videoLocalCacheFileList is Nothing. Empty entries
        ' in the list are logged and skipped, not treated as failures.
        Dim loadFiles As New List(Of String)
        Dim cvCrpt As ElvaRiaPackageUtil.CvCrypto = Nothing
        Dim abortBatchCopy As Boolean = False

        'If false, then copy to temp cache is success
        Try
            ' isStopped is read only here, before any copying, so a stop requested during the loop
            ' does not interrupt it.
            If Me.isStopped OrElse
                String.IsNullOrEmpty(targetDirPath) Then
                Return Nothing
            End If

            If videoLocalCacheFileList IsNot Nothing Then
                cvCrpt = New CvCrypto()
                If Directory.Exists(targetDirPath) = False Then
                    Directory.CreateDirectory(targetDirPath)
                End If
                For Each sourceFilePath As String In videoLocalCacheFileList
                    If String.IsNullOrEmpty(sourceFilePath) Then
                        ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(Nothing, "Invalid cache file path.", "{CB780DD9-B63B-43C8-9202-43887C5204BD}")
                        Continue For
                    End If
                    ' The copy is always named .mp4 whatever the source extension. Example:
                    ' "C:\Cache\57.dat" becomes targetDirPath\57.mp4.
                    Dim destVideoFileName As String = String.Format("{0}.mp4", System.IO.Path.GetFileNameWithoutExtension(sourceFilePath))
                    Dim sourceDirPath As String = Path.GetDirectoryName(sourceFilePath)
                    Dim destVideoFilePath As String = Path.Combine(targetDirPath, destVideoFileName)

                    Try
                        'Copy local cache file to temp cache directory
                        If CopyFileWithProgressUpdate(sourceFilePath, destVideoFilePath, True) = False Then
                            abortBatchCopy = True
                        End If
                    Catch ex As UnauthorizedAccessException
                        abortBatchCopy = True
                        ShowMessageBox(String.Format("The current user account does not have permission to access ElvaRia cache video folder:{0}{0}{1}{0}{0}Please ensure that the current user can read and write to this folder and then try again.",
                                                vbNewLine, sourceDirPath), vbExclamation, Me.Text)
                    Catch ex As DirectoryNotFoundException
                        abortBatchCopy = True
                        ShowMessageBox(String.Format("ElvaRia local cache data directory could not be located at the following path:{0}{0}{1}{0}{0}Please ensure that this folder can be accessed and then try again.",
                                                vbNewLine, sourceDirPath), vbExclamation, Me.Text)
                    Catch ex As FileNotFoundException
                        abortBatchCopy = True
                        ShowMessageBox("An error has occurred whilst trying to locate the following video cache file:" & vbCrLf & vbCrLf & _
                                ex.FileName, vbExclamation, Me.Text)
                    Catch ex As IOException
                        abortBatchCopy = True
                        ShowMessageBox("An I/O error has occurred whilst transferring the compressed video from ElvaRia cache data file system." + vbCr + vbCr + _
                                "Please try again." + vbCr + vbCr + _
                                "For more information please visit http://" & ElvaRia.Resources.LocalWebSite & "/support/", _
                           MsgBoxStyle.Critical, Me.Text)
                    Catch ex As Exception
                        abortBatchCopy = True
                        ShowMessageBox("An error has occurred whilst copying the video cache file to your file system." & vbCr & vbCr & _
                                String.Format("Please restart {0} and try again.", "ElvaRia Chapter Concatenator") & _
                                vbCr & vbCr & _
                                "For more information please visit http://" & ElvaRia.Resources.LocalWebSite,
                           MsgBoxStyle.Critical, Me.Text)
                    End Try
                    ' Deletes the possibly partial copy of the failing file. Exit For then stops
                    ' the batch, and the block after the loop removes the files already copied.
                    If abortBatchCopy Then
                        'Clean up in the case of error
                        Try
                            If String.IsNullOrEmpty(destVideoFilePath) = False AndAlso _
                                System.IO.File.Exists(destVideoFilePath) Then
                                System.IO.File.Delete(destVideoFilePath)
                            End If
                        Catch ex As Exception
                            ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, "An error occurred while deleting the temp local cache file.", "{B4C16157-03D7-4099-9E66-2B9B8484DB0A}")
                        End Try
                        Exit For
                    Else
                        ' Decryption is done in place on the copy, so the cache source is left as
                        ' it was and only the file in targetDirPath is decrypted.
                        If File.Exists(destVideoFilePath) Then
                            'decode the videofile
                            If cvCrpt IsNot Nothing Then
                                cvCrpt.DecryptFile(destVideoFilePath)
                            End If

                            loadFiles.Add(destVideoFilePath)
                        Else
                            ' A missing destination after a copy that reported success also aborts
                            ' the whole batch.
                            abortBatchCopy = True
                            ShowMessageBox("Unable to copy the file from " + sourceDirPath + " to " + destVideoFilePath + vbCr + vbCr + _
                                    "Chapters merging/editing operation is aborted. Please ensure sufficient file access permission is granted for the current user and then try again later." + vbCr + vbCr + _
                               "For more information please visit http://" & ElvaRia.Resources.LocalWebSite, _
                               MsgBoxStyle.Critical, Me.Text)
                            Exit For
                        End If
                    End If
                Next

                ' Deletes every earlier successful copy so that the caller receives Nothing and no
                ' decrypted files are left behind.
                If abortBatchCopy Then

                    'Clean up in the case of error
                    If loadFiles IsNot Nothing Then
                        For Each f In loadFiles

                            Try
                                If String.IsNullOrEmpty(f) = False AndAlso _
                                    System.IO.File.Exists(f) Then
                                    System.IO.File.Delete(f)
                                End If

                            Catch ex As Exception
                                ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, "An error occurred while cleaning up the temp local cache files.", "{B0C2F0A3-CE10-42AC-AE30-A1A3E0E8C30D}")
                            End Try
                        Next
                        loadFiles = Nothing
                    End If
                End If

            End If
        Catch ex As Exception
            ' An unexpected exception gets the same cleanup and result as an aborted batch, then
            ' is logged.
            If loadFiles IsNot Nothing Then
                For Each f In loadFiles

                    Try
                        If String.IsNullOrEmpty(f) = False AndAlso _
                            System.IO.File.Exists(f) Then
                            System.IO.File.Delete(f)
                        End If
                    Catch ex_del As Exception
                        ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex_del, "An error occurred while cleaning up the temp local cache files due to exception caught.", "{25A8C835-B551-4310-A12E-39E199018028}")
                    End Try
                Next
                loadFiles = Nothing
            End If
            ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{E3D01CC8-43FD-43B7-967E-BDCA623BC170}")
        Finally
            ' Finally also runs after the early Return Nothing, when cvCrpt is still Nothing.
            If cvCrpt IsNot Nothing Then
                cvCrpt.Dispose()
            End If
        End Try
        Return loadFiles
    End Function

    ''' <summary>
    ''' Compares the extension ignoring case. "clip.MP4" gives True, while "clip.mp4.bak" and a path
    ''' without an extension give False. If GetExtension throws on the path, the error is logged and
    ''' the result stays False.
    ''' </summary>
    Private Function IsMP4Video(videoFilePath As String) As Boolean
        Dim FileExtension As String
        Dim result As Boolean = False
        Try
            FileExtension = System.IO.Path.GetExtension(videoFilePath)

            If String.Compare(FileExtension, ".mp4", True) = 0 Then
                result = True
            End If

        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{DE92F037-9C11-47DA-B737-A45DC6760706}")
        End Try
        Return result
    End Function

#End Region

End Class
