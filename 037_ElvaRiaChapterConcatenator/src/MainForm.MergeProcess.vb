' Merges a video's selected chapters into one chapter and saves the result to the local library.
' Chapter sources are found by chapter checksum, either as server download links (the lowest
' resolution available for each chapter) or as files in the local cache.
' ExecuteVideoMergingProcess takes the loaded chapter files, transcodes them when a subset
' containing non-mp4 files is merged, and stitches them together. It then hands the merged video
' and subtitle to FinalizeVideoMergingProcess. That step either rebuilds the current video's
' chapters or, when saveAsNew is set, creates a copied video record through
' CreateNewVideoWithMergedChapter, and then attaches the merged subtitle through
' UpdateChapterSubtitle.
Imports System.Drawing.Imaging
Imports DeOps.Utility.Types
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Threading
Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.Upload.Components.Data
Imports ElvaRia.Upload.Components
Imports ElvaRia.Library.Api.Client

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    Implements System.IServiceProvider, ElvaRia.Components.MediaEditor.IProgressMonitor

#Region " Variables Declaration "

#End Region

#Region "Download Chapter File From Server"

    ''' <summary>
    ''' This function gets all the selected chapters' download link (lowest resolution)
    ''' </summary>
    ''' <param name="clkPkg">The clickpackage of the selected video</param>
    ''' <param name="chapterChecksums">The list of selected chapters' file checksums</param>
    ''' <remarks>return: This function will return the list of selected chapter file download link. A chapter that is not on server
    ''' is left out, so the caller counts the missing links. It returns null for an invalid package, a failed lookup or an error</remarks>
    Private Function GetChapterFileDownloadLinks(clkPkg As ElvaRiaPackageUtil.ClkPackage, chapterChecksums As List(Of String)) As List(Of String)
        ' The list stays empty if every checksum is null or empty, and in that case the server is
        ' never queried. A Nothing return means failure, while a short list means some chapters
        ' had no match or no usable link.
        Dim listOfChapterFileDownloadLink As List(Of String) = New List(Of String)()
        Dim onlineVideo As Video = Nothing
        Try
            If (clkPkg Is Nothing) Then
                ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.GeneralLogger).RecordMessage(Nothing, "Invalid video info.", "{9F2BFDDA-BA18-4BA3-841B-20E00913B1BB}") ' Do not localize
                Return Nothing
            End If

            ' Verify if all selected chapters are exist on server

            For Each chapterChecksum As String In chapterChecksums
                If (Not String.IsNullOrEmpty(chapterChecksum)) Then
                    ' The online video is fetched once, on the first non-empty checksum, and
                    ' reused for the rest. A failed fetch aborts the whole lookup with Nothing
                    ' rather than returning a partial list.
                    If (onlineVideo Is Nothing) Then
                        Dim webplayerClient As IWebplayerApiClient = Nothing
                        webplayerClient = Me.GetService(Of IWebplayerApiClient)()

                        onlineVideo = OnlineUtility.GetOnlineVideo(clkPkg.HomeDirectLink, webplayerClient, CurrentProxy)

                        If (onlineVideo Is Nothing) Then
                            ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.GeneralLogger).RecordMessage(Nothing, String.Format("Unable to retrieve the online video info with the provided home link: {0}", clkPkg.HomeDirectLink), "{BF3A7CF2-18B5-46DA-BF62-53D2DEBAAB64}") ' Do not localize
                            Return Nothing
                        End If
                    End If

                    If (onlineVideo.Chapters IsNot Nothing) Then
                        ' Copies the loop variable into a plain local for the lambda below; the
                        ' lambda is evaluated at once inside FirstOrDefault.
                        Dim currentChecksum = chapterChecksum

                        ' Attempt to find a safe zip file with a given chapter checksum
                        Dim chapterFileToDownload As Chapter = onlineVideo.Chapters.Where(Function(cp) cp.CheckSum = currentChecksum).FirstOrDefault()

                        ' An unmatched checksum adds nothing. For a match, tiers are tried from
                        ' 240p up to 1080p, and a tier counts only when its Has flag is set and
                        ' its URL is non-empty. For example, Has240p True with an empty Url240p,
                        ' and Has360p True with a URL, yields the 360p link. If no tier qualifies,
                        ' the chapter is silently left out.
                        If (chapterFileToDownload IsNot Nothing) Then
                            ' Download a file with the lowest resolution

                            If (chapterFileToDownload.Has240p AndAlso Not String.IsNullOrEmpty(chapterFileToDownload.Url240p)) Then
                                listOfChapterFileDownloadLink.Add(chapterFileToDownload.Url240p)
                            ElseIf (chapterFileToDownload.Has360p AndAlso Not String.IsNullOrEmpty(chapterFileToDownload.Url360p)) Then
                                listOfChapterFileDownloadLink.Add(chapterFileToDownload.Url360p)
                            ElseIf (chapterFileToDownload.Has480p AndAlso Not String.IsNullOrEmpty(chapterFileToDownload.Url480p)) Then
                                listOfChapterFileDownloadLink.Add(chapterFileToDownload.Url480p)
                            ElseIf (chapterFileToDownload.Has720p AndAlso Not String.IsNullOrEmpty(chapterFileToDownload.Url720p)) Then
                                listOfChapterFileDownloadLink.Add(chapterFileToDownload.Url720p)
                            ElseIf (chapterFileToDownload.Has1080p AndAlso Not String.IsNullOrEmpty(chapterFileToDownload.Url1080p)) Then
                                listOfChapterFileDownloadLink.Add(chapterFileToDownload.Url1080p)
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' A null chapterChecksums list also lands here because For Each throws on it, so the
            ' caller receives Nothing, never the links gathered so far.
            listOfChapterFileDownloadLink = Nothing
            ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.GeneralLogger).RecordMessage(ex, Nothing, "{AD7D08D5-8815-40C5-94EB-82F0C3B9D3F4}")
        End Try

        Return listOfChapterFileDownloadLink
    End Function

    ''' <summary>
    ''' Maps each non-empty checksum, in input order, to the first cached video file found for it.
    ''' The search stops at the first checksum with no cached file, so the result then holds only
    ''' the files found before that gap. A count lower than the number of non-empty checksums
    ''' therefore means something was missing. Errors are logged and the list collected so far is
    ''' returned, never Nothing.
    ''' </summary>
    Private Function GetChapterLocalCacheFiles(chapterChecksums As List(Of String)) As List(Of String)
        Dim listOfChapterLocalCacheFiles As New List(Of String)

        Try
            For Each chapterChecksum As String In chapterChecksums
                If (Not String.IsNullOrEmpty(chapterChecksum)) Then
                    Dim chapterFileToDownload As IEnumerable(Of String) = Nothing

                    ' An empty LocalCachePath falls back to DataPath as the cache root.
                    If (String.IsNullOrEmpty(LocalCachePath)) Then
                        chapterFileToDownload = CacheFileUtility.EnumerateLocalCacheVideoFiles(DataPath, chapterChecksum)
                    Else
                        chapterFileToDownload = CacheFileUtility.EnumerateLocalCacheVideoFiles(LocalCachePath, chapterChecksum)
                    End If

                    If (chapterFileToDownload IsNot Nothing AndAlso chapterFileToDownload.Any()) Then
                        ' When several cached files share a checksum, only the first one
                        ' enumerated is kept.
                        listOfChapterLocalCacheFiles.Add(chapterFileToDownload.FirstOrDefault())
                    Else
                        ' Stop here because the selected file cannot be located locally
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.GeneralLogger).RecordMessage(ex, Nothing, "{8F4569F6-398C-4ECF-AAC4-9F8CCB954F60}")
        End Try

        Return listOfChapterLocalCacheFiles
    End Function

    ''' <summary>
    ''' Returns True only when transcoding (if it runs), stitching and finalising all succeed. item
    ''' is written only to record the transcode log path when a transcode fails. An exception is
    ''' logged and gives False, without the file deletions that the explicit failure paths perform.
    ''' </summary>
    Private Function ExecuteVideoMergingProcess(ByRef item As CVVideoBinding, clkPkg As ElvaRiaPackageUtil.ClkPackage, loadedFilePaths As List(Of String), chapterIdList As List(Of Integer)) As Boolean
        Dim selectedChaptersDetailList As List(Of ElvaRiaPackageUtil.ClkPackage.Chapter) = Nothing
        Dim transcodedFileList As List(Of String) = Nothing
        Dim mergedVideoFilePathName As String = Nothing
        Dim mergedSubtitlePathName As String = Nothing
        Dim isMergedAndSaved As Boolean = False

        Try
            ' 2. Merge the video chapter(s) - FFmpeg
            If (loadedFilePaths Is Nothing) Then
                ' A Nothing list means loading failed before this call, so nothing is merged.
                UpdateMessage("Chapter files cannot be loaded successfully.", Nothing)
                Return isMergedAndSaved
            End If

            ''3. Check and transcode wmv/avi file to mp4
            selectedChaptersDetailList = GetSelectedChapterDetails(clkPkg, chapterIdList)

            ' Only run this block if there is selected chapter subset
            If ((clkPkg.Chapters.Count <> loadedFilePaths.Count) AndAlso (loadedFilePaths.Where(Function(cFile) String.Compare(System.IO.Path.GetExtension(cFile), ".mp4", True) <> 0).Select(Function(cFile) cFile).Count > 0)) Then
                transcodedFileList = New List(Of String)()

                Dim videoTranscoder As New VideoTranscoder(Me)
                Dim isTranscodeVideoFail As Boolean = False
                Dim loadedFileCount As Integer = loadedFilePaths.Count
                Dim transcodeCurrentCount As Integer = 0

                For Each localVideoFile As String In loadedFilePaths
                    Dim transcodedVideoFile As String = Nothing
                    Dim errorMessage As String = Nothing
                    ' The counter is shown 1-based, e.g. (1/3) for the first file, and the
                    ' progress Value is reset to 0 for each file.
                    UpdateMessage(String.Format("Transcoding video in preparation for merging... ({0}/{1})", transcodeCurrentCount + 1, loadedFileCount), Nothing)
                    Me.Value = 0
                    Dim illegalChar As New Regex("[\\\/\:\*\?\""\<\>\|]")
                    ' Every file in one run shares one log file named after the trimmed package
                    ' title, with \ / : * ? " < > | stripped. For example, a title of "A/B: Intro"
                    ' gives transcode_log_AB Intro.txt in the logger's directory.
                    Dim transcodeLogFilePathName As String = System.IO.Path.Combine(ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.GeneralLogger).Logger.DirectoryPath, "transcode_log_" & illegalChar.Replace(clkPkg.Title.Trim(), String.Empty) & ".txt")
                    LnLog("transcodeLog:" & transcodeLogFilePathName) ' Do not localize
                    ' Do transcoding here

                    ' NOTE: The transcoded file path is equal to the original path but with '.mp4' file extension
                    If (videoTranscoder.TranscodeVideo(localVideoFile, transcodeLogFilePathName, transcodedVideoFile, errorMessage)) Then
                        ' Each source is deleted as soon as its transcode succeeds, so after a
                        ' full pass the merge list holds only transcoder outputs.
                        transcodedFileList.Add(transcodedVideoFile)
                        ' Delete the source file
                        Me.DeleteFile(localVideoFile)
                    Else
                        ' The first failure stops the loop. Later files are never transcoded and
                        ' are removed by the clean-up below.
                        isTranscodeVideoFail = True
                        ' The binding keeps the path of the log written by the failed run.
                        item.FullPathToTranscodeLog = transcodeLogFilePathName
                        ' Delete the source file immediately
                        Me.DeleteFile(localVideoFile)

                        If (errorMessage IsNot Nothing) Then
                            UpdateMessage((errorMessage), Nothing)
                        End If

                        Exit For
                    End If

                    transcodeCurrentCount += 1
                Next

                ' Clean-up removes every source still on disk and every transcoded output produced
                ' so far. Each deletion has its own Try, so one failure does not stop the rest.
                If (isTranscodeVideoFail) Then
                    ' Do the clean-up here

                    For Each localVideoFile As String In loadedFilePaths
                        Try
                            If (System.IO.File.Exists(localVideoFile)) Then
                                DeleteFile(localVideoFile)
                            End If
                        Catch ex As Exception
                            ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.GeneralLogger).RecordMessage(ex, "An error occurred while cleaning up the source video files.", "{1B9A945B-7938-4E3E-9802-106B4A65C8AF}") ' Do not localize
                        End Try
                    Next

                    For Each transcodedFile As String In transcodedFileList
                        Try
                            If (System.IO.File.Exists(transcodedFile)) Then
                                DeleteFile(transcodedFile)
                            End If
                        Catch ex As Exception
                            ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.GeneralLogger).RecordMessage(ex, "An error occurred while cleaning up the transcoded videos.", "{30E44D51-7FF0-410D-80E9-832D9A0EC3E3}") ' Do not localize
                        End Try
                    Next

                    Return isMergedAndSaved
                Else
                    ' 4. Disable the Stop Merge button 
                    Me.EnableStopMergeControl(False)
                End If
            End If

            ' Without transcoding, the loaded files are merged as they are. The list is a new list
            ' holding the same paths, so the failure branch below deletes the loaded source files
            ' themselves.
            If (transcodedFileList Is Nothing) Then
                transcodedFileList = New List(Of String)(loadedFilePaths)
            End If

            ' 5. Merge the video chapter(s) - ElvaRia Video Stitcher
            If (Not PerformVideoMerging(transcodedFileList, selectedChaptersDetailList, mergedVideoFilePathName, mergedSubtitlePathName)) Then
                ' On a stitching failure, every file in the merge list is deleted before returning
                ' False.
                ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.GeneralLogger).RecordMessage(Nothing, "Failed to merge chapters.", "{9B690EBC-1FC6-4617-A805-020B90244ADD}") ' Do not localize
                ' delete all transcoded video temp files 
                transcodedFileList.ForEach(Sub(f) DeleteFile(f))
                Return isMergedAndSaved
            Else
                ' 6. Merge the video chapter(s) - The final step for video chapter merging and saving

                isMergedAndSaved = FinalizeVideoMergingProcess(clkPkg, mergedVideoFilePathName, selectedChaptersDetailList, mergedSubtitlePathName)
                ' mergedVideoFilePathName and mergedSubtitlePathName go to the finalising step as
                ' they stand after PerformVideoMerging. That step deletes both files whether it
                ' succeeds or not.
                Return isMergedAndSaved
            End If
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.GeneralLogger).RecordMessage(ex, Nothing, "{1F84AA58-3100-4450-9F54-08B34A6B40FB}")
            Return False
        End Try
    End Function

#End Region

#Region " Merged Sequence Merge "

    ''' <summary>
    ''' Registers the stitched file in the library and attaches its subtitle. Returns False when the
    ''' merged duration cannot be read or an exception occurs. The Finally block deletes the merged
    ''' video and subtitle files in every outcome, so those paths must not be used after this call.
    ''' </summary>
    Private Function FinalizeVideoMergingProcess(clkPkg As ElvaRiaPackageUtil.ClkPackage, mergedVideoFilePath As String, selectedChaptersDetailList As List(Of ElvaRiaPackageUtil.ClkPackage.Chapter), mergedSubtitlePath As String) As Boolean
        Dim recordId As Integer = 0
        Dim mergedExternalVideoFile As ExternalVideoFile = Nothing

        ' The final step for Chapter Concatenation
        Try
            ' Saving the merged data here

            UpdateMessage("Finalising video merging...", Nothing)
            ' Compute the merged video duration

            Dim mergedVideoFileInfo As New System.IO.FileInfo(mergedVideoFilePath)
            ' Duration is read from the merged file itself and converted with CInt. A value of 0
            ' or less is treated below as a failed merge, and that return still runs the Finally
            ' clean-up.
            mergedExternalVideoFile = New ExternalVideoFile() With { _
                    .FullFilePath = mergedVideoFilePath, _
                    .VideoDuration = CInt(VideoUtility.GetVideoDuration(mergedVideoFileInfo.FullName, True)), _
                    .FileExtension = mergedVideoFileInfo.Extension, _
                    .FileSize = mergedVideoFileInfo.Length _
            }
            If (mergedExternalVideoFile IsNot Nothing AndAlso mergedExternalVideoFile.VideoDuration <= 0) Then
                ' Unable to get the video duration, an error had been found on video merging
                UpdateMessage("Unable to retrieve the video duration of the merged video.", Nothing)
                Return False
            End If

            ' saveAsNew chooses between rebuilding the chapters of the current video and creating
            ' a separate video record.
            If (Not saveAsNew) Then
                ' -------------------------------------------------------------------------------
                ' Update the current video with the chapters changes
                ' -------------------------------------------------------------------------------

                Dim mergedChapterIDList As List(Of Integer) = New List(Of Integer)(clkPkg.Chapters.Count)
                ' Every existing chapter ID is collected, not just the selected ones, and all of
                ' them go to RemoveChapters. AddVideoChapters is then called with the merged file
                ' and the selected chapter details.
                clkPkg.Chapters.ForEach(Sub(chapter) mergedChapterIDList.Add(chapter.ID))

                RemoveChapters(clkPkg.ID, mergedChapterIDList.ToArray(), True)
                AddVideoChapters(clkPkg.ID, clkPkg, mergedExternalVideoFile, selectedChaptersDetailList, False)
                ' HomeStatus follows Synchronized: Existing when synchronized, otherwise
                ' NotAvailable. Save-as copies use the same rule.
                If (clkPkg.Synchronized) Then
                    clkPkg.HomeStatus = ElvaRiaPackageUtil.ClkPackage.HomeStatusByte.Existing
                Else
                    clkPkg.HomeStatus = ElvaRiaPackageUtil.ClkPackage.HomeStatusByte.NotAvailable
                End If

                Dim directDS As ElvaRia.Data.Local.DirectLibraryDataSource = Me.GetService(Of ElvaRia.Data.Local.DirectLibraryDataSource)()

                ' update the database
                Using writer As New ElvaRiaPackageUtil.CvdbWriter(MainForm.LibraryDatabasePath)
                    ' Concurrency issues are accepted for this update. The add in
                    ' CreateNewVideoWithMergedChapter does not set this property.
                    writer.AcceptConcurrencyIssue = True
                    writer.BinaryDataPath = MainForm.DataPath
                    writer.UpdateVideoSyncStatus(clkPkg, directDS.RawData)
                End Using

                recordId = clkPkg.ID
            Else
                ' -------------------------------------------------------------------------------
                ' Create a new video (the 'saveAs' logic)
                ' -------------------------------------------------------------------------------

                Dim targetContentNode As TreeNode = Nothing

                ' Content nodes are keyed by category, so CategoryID 7 gives Category_7. If no
                ' node matches, TryGetValue leaves targetContentNode as Nothing, and that is
                ' passed on.
                Dim targetVideoNodeID As String = String.Format("Category_{0}", clkPkg.CategoryID.ToString())

                Me.contentNodeList.TryGetValue(targetVideoNodeID, targetContentNode)
                ' recordId stays 0 if the new record could not be created or an error occurred
                ' there.
                recordId = CreateNewVideoWithMergedChapter(clkPkg, mergedExternalVideoFile, selectedChaptersDetailList, targetContentNode)
            End If

            ' Update the subtitle which related to the current video
            If (Not String.IsNullOrEmpty(mergedSubtitlePath) AndAlso selectedChaptersDetailList IsNot Nothing) Then
                ' One slot per chapter after the merge, counting the unselected chapters plus one
                ' merged chapter. Example: 6 chapters with 3 selected gives 6 - 3 + 1 = 4 slots.
                Dim mergedSubtitleTempFiles As String() = New String(clkPkg.Chapters.Count - selectedChaptersDetailList.Count + 1 - 1) {}
                ' Only the slot for the first selected chapter's Number is filled. For example,
                ' merging chapters 2 to 4 fills index 1, which is the slot UpdateChapterSubtitle
                ' reads for chapter Number 2. The other slots stay Nothing, and isMergeOperation
                ' True keeps them from being logged as missing.
                mergedSubtitleTempFiles(selectedChaptersDetailList.First().Number - 1) = mergedSubtitlePath
                UpdateChapterSubtitle(recordId, mergedSubtitleTempFiles, True)
            End If

            ' _queueEvent is signalled only on the success path; every error return skips it.
            _queueEvent.Set()

            Return True
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.GeneralLogger).RecordMessage(ex, Nothing, "{8FE57EC3-22D5-414C-9712-C61ADDF419B3}")
            Return False
        Finally
            ' -------------------------------------------------------------------------------
            ' Do the clean-up here
            ' -------------------------------------------------------------------------------

            If (mergedVideoFilePath IsNot Nothing) Then
                ' These deletions run after UpdateChapterSubtitle has copied the subtitle, so
                ' removing the temporary files does not lose the saved copy.
                DeleteFile(mergedVideoFilePath)
            End If

            If (Not String.IsNullOrEmpty(mergedSubtitlePath)) Then
                DeleteFile(mergedSubtitlePath)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Reloads record recordId from the library into a fresh package. For each chapter, the file in
    ''' slot chapter.Number - 1 of subtitleTempFiles is copied into DataPath\Subtitles, after the
    ''' chapter is flagged as having a subtitle. Nothing happens if the data source service is
    ''' unavailable or the record has no chapters.
    ''' </summary>
    Private Sub UpdateChapterSubtitle(recordId As Integer, subtitleTempFiles As String(), Optional isMergeOperation As Boolean = False)
        Dim videoClkPkg As New ElvaRiaPackageUtil.ClkPackage()
        Dim directDS As ElvaRia.Data.Local.DirectLibraryDataSource = Nothing
        Dim mediumFileId As Integer = 0

        Try
            directDS = Me.GetService(Of ElvaRia.Data.Local.DirectLibraryDataSource)()

            If (directDS IsNot Nothing) Then
                videoClkPkg.ReadLibraryRecord(recordId, directDS)

                If (videoClkPkg.Chapters Is Nothing) Then
                    Return
                End If

                ' Update the subtitle for all available chapter(s)
                For Each chapter As ElvaRiaPackageUtil.ClkPackage.Chapter In videoClkPkg.Chapters
                    If (chapter Is Nothing) Then
                        ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.GeneralLogger).RecordMessage(Nothing, "Could not load the video chapter information!", "{7E955529-E515-449A-834F-B3C14BF4B43E}") ' Do not localize
                    Else
                        ' A chapter Number larger than the array length throws here. The exception
                        ' is logged below and the remaining chapters are not processed.
                        If (String.IsNullOrEmpty(subtitleTempFiles(chapter.Number - 1))) Then
                            If (Not isMergeOperation) Then
                                ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.GeneralLogger).RecordMessage(Nothing, "Subtitle file is not available!", "{B592F496-CF0E-47AA-8190-C78FD4656D7C}") ' Do not localize
                            End If
                        Else
                            ' A missing or zero-length file is skipped without a log entry.
                            If (System.IO.File.Exists(subtitleTempFiles(chapter.Number - 1)) AndAlso (New System.IO.FileInfo(subtitleTempFiles(chapter.Number - 1))).Length > 0) Then
                                mediumFileId = chapter.ID

                                directDS.UpdateVideoChapterSubtitle(mediumFileId, True)

                                Dim subtitleFolder As String = System.IO.Path.Combine(MainForm.DataPath, "Subtitles\")
                                ' Named by chapter ID, e.g. chapter ID 812 becomes
                                ' Subtitles\812.srt; File.Copy overwrites an existing file.
                                Dim fileName As String = String.Format("{0}.srt", mediumFileId.ToString())
                                Dim targetFullPathName As String = System.IO.Path.Combine(subtitleFolder, fileName)

                                System.IO.File.Copy(subtitleTempFiles(chapter.Number - 1), targetFullPathName, True)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.GeneralLogger).RecordMessage(ex, Nothing, "{5813D3F0-8E91-4FA5-9282-37AB166FFC1B}")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new package from the old one's metadata, writes it to the library, then adds the
    ''' merged chapter set with the old package as the chapter source. Returns the new record ID, or
    ''' 0 when the write leaves no positive ID or any step throws.
    ''' </summary>
    Private Function CreateNewVideoWithMergedChapter(oldVideoClkPkg As ElvaRiaPackageUtil.ClkPackage, mergedVideo As ExternalVideoFile, selectedChaptersForMerging As List(Of ElvaRiaPackageUtil.ClkPackage.Chapter), parentNode As TreeNode) As Integer
        Dim recordId As Integer = 0
        Dim newVideoClkPkg As ElvaRiaPackageUtil.ClkPackage = Nothing
        Dim directDS As ElvaRia.Data.Local.DirectLibraryDataSource = Nothing

        Try
            newVideoClkPkg = New ElvaRiaPackageUtil.ClkPackage()
            directDS = Me.GetService(Of ElvaRia.Data.Local.DirectLibraryDataSource)()

            ' Update the metadata that is saved from UI to the clkPkg (pre-save)

            ' For the 'Save As' use case, it need to create new video clkPkg record with all the field in the current selected file instead of just some fields
            ' 1. Title - ok
            ' 2. Series + category - ok
            ' 3. Tags - ok
            ' 4. HomeDirectLink and HomeHtmlLink
            ' 5. HomeStatus - 1 OR 0 (same as the original file)
            ' 6. Format - No need (auto apply) (prepare all the file type (file name) and copy command - "Synchronise to web" click event handler)
            '    - No need to create ClkPkg file and copy to home directory. This is done when user click "Synchronise to web")
            ' 7. Duration - ok
            ' 8. Year - ok
            ' 9. Producer - ok
            ' 10. ID (Identifier) - ok
            ' 11. Distributor - ok
            ' 12. Description - ok
            ' 13. Audience rating - ok
            ' 14. Audience grade level - ok
            ' 15. Intended audience - ok
            ' 16. Publisher - ok
            ' 17. Source - ok
            ' 18. Grade level - ok
            ' 19. Permission - ok
            ' 20. Attributes - ok
            ' 21. Protected Key - ok
            ' 22. Protected Value - ok
            ' 23. Is Exportable - ok

            newVideoClkPkg.Title = oldVideoClkPkg.Title + " (Merged)"

            ' Update video series id and the name list
            newVideoClkPkg.SeriesID = oldVideoClkPkg.SeriesID
            newVideoClkPkg.Series = oldVideoClkPkg.Series

            newVideoClkPkg.Tags.AddRange(oldVideoClkPkg.Tags)

            ' Apply the metadata to the original clickpackage
            newVideoClkPkg.CategoryID = oldVideoClkPkg.CategoryID
            newVideoClkPkg.Category = oldVideoClkPkg.Category

            ' Home links are left empty for the copy, but HomeStatus is still taken from the
            ' original's Synchronized flag.
            newVideoClkPkg.HomeDirectLink = String.Empty
            newVideoClkPkg.HomeHtmlLink = String.Empty

            If (oldVideoClkPkg.Synchronized) Then
                newVideoClkPkg.HomeStatus = ElvaRiaPackageUtil.ClkPackage.HomeStatusByte.Existing
            Else
                newVideoClkPkg.HomeStatus = ElvaRiaPackageUtil.ClkPackage.HomeStatusByte.NotAvailable
            End If

            newVideoClkPkg.Package_Type = oldVideoClkPkg.Package_Type
            newVideoClkPkg.Duration = oldVideoClkPkg.Duration
            newVideoClkPkg.Year = oldVideoClkPkg.Year
            newVideoClkPkg.Producer = oldVideoClkPkg.Producer
            newVideoClkPkg.Identifier = oldVideoClkPkg.Identifier
            newVideoClkPkg.Distributor = oldVideoClkPkg.Distributor
            newVideoClkPkg.Description = oldVideoClkPkg.Description
            newVideoClkPkg.IntendedAudienceValue = oldVideoClkPkg.IntendedAudienceValue
            newVideoClkPkg.AudienceRatingID = oldVideoClkPkg.AudienceRatingID
            newVideoClkPkg.Publisher = oldVideoClkPkg.Publisher
            newVideoClkPkg.Source = oldVideoClkPkg.Source
            newVideoClkPkg.GradeLevel = oldVideoClkPkg.GradeLevel

            newVideoClkPkg.PermissionValue = oldVideoClkPkg.PermissionValue
            newVideoClkPkg.Attributes = oldVideoClkPkg.Attributes
            newVideoClkPkg.ProtectedKey = oldVideoClkPkg.ProtectedKey
            newVideoClkPkg.ProtectedValue = oldVideoClkPkg.ProtectedValue

            newVideoClkPkg.IsExportable = oldVideoClkPkg.IsExportable

            ' Load a cover image for saving

            If (oldVideoClkPkg.CoverImage IsNot Nothing AndAlso Not String.IsNullOrEmpty(oldVideoClkPkg.CoverImage.Path)) Then
                Try
                    ' The cover path is reused only if the file exists on disk. An error here is
                    ' logged, and the video is still saved without a cover.
                    If (System.IO.File.Exists(oldVideoClkPkg.CoverImage.Path)) Then
                        ' File.Exists here
                        If (newVideoClkPkg.CoverImage Is Nothing) Then
                            newVideoClkPkg.CoverImage = New ElvaRiaPackageUtil.ClkPackage.AttachedFile()
                        End If

                        newVideoClkPkg.CoverImage.Path = oldVideoClkPkg.CoverImage.Path
                    End If
                Catch ex As Exception
                    ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.GeneralLogger).RecordMessage(ex, Nothing, "{416FCA38-56E6-411A-8717-8C1CFBA89C93}")
                End Try
            End If

            Using writer As New ElvaRiaPackageUtil.CvdbWriter(MainForm.LibraryDatabasePath)
                writer.BinaryDataPath = MainForm.DataPath
                ' The new record's ID is read back from newVideoClkPkg after this write.
                writer.AddRecordToLibrary(newVideoClkPkg, directDS.RawData)
            End Using

            ' Chapters are added only when the package holds a positive ID after the write;
            ' otherwise recordId stays 0.
            If (newVideoClkPkg.ID > 0) Then
                recordId = newVideoClkPkg.ID

                ' The last argument is True here, while the in-place update in
                ' FinalizeVideoMergingProcess passes False.
                AddVideoChapters(newVideoClkPkg.ID, oldVideoClkPkg, mergedVideo, selectedChaptersForMerging, True)
            End If

        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ElvaRiaPackageUtil.Log.GeneralLogger).RecordMessage(ex, Nothing, "{21261B69-51E6-4719-9AA1-05DED4897393}")
        End Try

        Return recordId
    End Function

#End Region

End Class
