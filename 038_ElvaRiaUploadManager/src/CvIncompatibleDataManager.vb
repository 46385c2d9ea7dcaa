Imports System.IO
Imports ElvaRia.Upload.Components.IPC.ServiceIPC
Imports ElvaRia.Data.Local.Controllers
Imports ElvaRia.Upload.Forms
Imports ElvaRia.Upload.Components
Imports ElvaRiaPackageUtil
Imports ElvaRia.CvControls
Imports ElvaRia.Data.Local

''' <summary>
''' Class manages incompatible categories, records, record errors, and chapter errors
''' </summary>
''' <remarks></remarks>
Friend Class CvIncompatibleDataManager

    ''' <summary>
    ''' Return an incompatible data containing all incompatible category, record, record error, and chapter error
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetInCompatibleData() As CvIncompatibleData
        ' The record list must be built first, because categories, record errors and chapter
        ' errors are all derived from it.
        Dim recordList As List(Of CvdbRecordWithChapter) = Me.GetNotCompatibleRecordList()
        Dim categoryList As List(Of CvCate(Of CvdbRecordWithChapter)) = Me.GetNotCompatibleCategoryList(recordList)
        Dim recordErrorList As List(Of RecordState) = Me.GetRecordErrorList(recordList)
        Dim chapterErrorList As List(Of ProcessError) = Me.GetChapterErrorList(recordList)

        ' Each call builds a new snapshot. Later changes in the library or on disk are not
        ' reflected in it.
        Dim cvIncompatibleData As New CvIncompatibleData()

        cvIncompatibleData.AddCategories(categoryList)
        cvIncompatibleData.AddRecords(recordList)
        cvIncompatibleData.AddRecordErrors(recordErrorList)
        cvIncompatibleData.AddChapterErrors(chapterErrorList)

        Return cvIncompatibleData
    End Function

    ''' <summary>
    ''' Return a list of incompatible records.
    ''' A record is incompatibled when it is synced and 
    ''' CompressError is true (format error)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetNotCompatibleRecordList() As List(Of CvdbRecordWithChapter)
        Dim ds As CvLibraryDataSource = Nothing
        Dim incompatibleRecordList As List(Of CvdbRecordWithChapter)
        Try
            ds = CvLibraryData.CreateDataSource()
            ' This data source is separate from the one used for categories. The two loads are
            ' matched only by category ID.
            ds.LoadAllLibraryVideos(16, True)
            Dim libraryDataCollection As CvLibraryDataCollection = _
                CvLibraryData.GetLibraryDataCollection(ds)
            ' Records that are already uploaded are left out even when their conversion
            ' failed.
            incompatibleRecordList = (From record As CvdbRecordWithChapter In _
                                      libraryDataCollection.RecordList.Values _
                                      Where record.Synchronized = True AndAlso _
                                      record.CompressError = True AndAlso _
                                      record.Uploaded = False _
                                      Select record).ToList()

        Finally
            'Always make sure the automation was disposed of
            If ds IsNot Nothing Then
                ' Disposal happens even when loading throws. The exception still propagates
                ' out of GetInCompatibleData, because nothing catches it here.
                ds.Dispose()
            End If
        End Try
        Return incompatibleRecordList
    End Function

    ''' <summary>
    ''' Get a list of incompatible categories.
    ''' A category is incompatible when it contains at least one incompatible record.
    ''' </summary>
    ''' <param name="incompatibleRecordList">a list of incompatible records.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetNotCompatibleCategoryList(incompatibleRecordList As List(Of CvdbRecordWithChapter)) As List(Of CvCate(Of CvdbRecordWithChapter))
        Dim ds As CvLibraryDataSource = Nothing
        Dim incompatibleCategoryList As List(Of CvCate(Of CvdbRecordWithChapter))

        Try
            ds = CvLibraryData.CreateDataSource()
            ' This is a second load with default arguments. The categories come from this
            ' load, not from the one that produced the records.
            ds.LoadAllLibraryVideos()
            Dim libraryDataCollection As CvLibraryDataCollection = _
                CvLibraryData.GetLibraryDataCollection(ds)
            Dim incompatibleFullCategoryList As New List(Of CvCate(Of CvdbRecordWithChapter))
            ' Several records can share a category ID. Distinct below looks up each ID only
            ' once.
            Dim categoryIdList = (From record As CvdbRecordWithChapter In incompatibleRecordList _
                                  Select record.CategoryID)

            ' Add all incompatible categories into a list
            For Each categoryId As Integer In categoryIdList.Distinct()
                ' A category ID that is not in this load's category list is skipped silently.
                If libraryDataCollection.CategoryList.ContainsKey(categoryId) = True Then
                    Dim category As CvCate(Of CvdbRecordWithChapter) = libraryDataCollection.CategoryList(categoryId)

                    ' Include all parent categories into the list
                    AddCategoriesToList(category, incompatibleFullCategoryList)
                End If
            Next

            ' Remove all duplicated categories
            incompatibleCategoryList = incompatibleFullCategoryList.Distinct().ToList()
        Finally
            'Always make sure the automation was disposed of
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try

        Return incompatibleCategoryList
    End Function

    ''' <summary>
    ''' Get a list of record errors that are related to a list of incompatible records.
    ''' </summary>
    ''' <param name="recordList">a list of incompatible records</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetRecordErrorList(recordList As List(Of CvdbRecordWithChapter)) As List(Of RecordState)
        Dim recordStateSerializer As New RecordStateSerializer()
        Dim recordErrorList As List(Of RecordState) = New List(Of RecordState)

        For Each record As CvdbRecordWithChapter In recordList
            Try
                ' If there is an error file written by the service, deserialize the error file
                ' and add a record error object into the list
                Dim filePath As String = recordStateSerializer.GetSerializedFilePath(record.ID)

                ' A record with no error file is still incompatible. It simply has no record
                ' error.
                If String.IsNullOrEmpty(filePath) = False AndAlso File.Exists(filePath) = True Then
                    Dim recordError As RecordState = recordStateSerializer.DeserializeState(filePath)

                    ' Only messages containing "Conversion failed" or "Error:" are kept, and
                    ' the match is case-sensitive. Any other message is dropped.
                    If String.IsNullOrWhiteSpace(recordError?.Message) = False Then
                        If recordError.Message.Contains("Conversion failed") = True OrElse _
                            recordError.Message.Contains("Error:") = True Then

                            recordErrorList.Add(recordError)
                        End If
                    End If
                End If

            Catch ex As Exception

            End Try
        Next

        Return recordErrorList
    End Function

    ''' <summary>
    ''' Get a list of chapter errors that are related to a list of incompatible records.
    ''' </summary>
    ''' <param name="recordList">a list of incompatible records</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetChapterErrorList(recordList As List(Of CvdbRecordWithChapter)) As List(Of ProcessError)
        Dim chapterErrorSerializer As New ProcessErrorStateSerializer()
        Dim chapterErrorList As New List(Of ProcessError)

        ' Get a list of chapters with error from each incompatible record
        Dim chapters = (From record As CvdbRecordWithChapter In recordList _
                        Where record.Chapters IsNot Nothing AndAlso _
                        record.Chapters.Count > 0 _
                        From chapter As ICvdbChapter In record.Chapters.Values _
                        Select chapter)

        For Each chapter As ICvdbChapter In chapters
            Try
                Dim filePath As String = ProcessErrorStateSerializer.GetStateFilePath(chapter.ID)

                If String.IsNullOrEmpty(filePath) = False AndAlso File.Exists(filePath) = True Then
                    Dim chapterError As ProcessError = chapterErrorSerializer.DeserializeState(filePath)

                    ' State files about anything other than a file are skipped. A file that
                    ' deserializes to Nothing is still reported below, so the chapter is not
                    ' lost.
                    If chapterError IsNot Nothing AndAlso chapterError.Object <> ProcessError.ErrorObject.Chapter Then
                        Continue For
                    End If

                    If chapterError Is Nothing Then
                        ' UpdateTime is the time of this scan, not the time of the failure.
                        chapterError = New ProcessError() With _
                            {.ID = chapter.ID, _
                            .Message = "ElvaRia Online file upload service could not process this file. Unable to parse the error state file.", _
                             .Object = ProcessError.ErrorObject.Chapter, _
                             .UpdateTime = DateTime.Now}
                    Else
                        ' Only a null or empty message is replaced. A message of spaces is
                        ' kept as it is.
                        If String.IsNullOrEmpty(chapterError.Message) = True Then
                            chapterError.Message = "ElvaRia Online file upload service could not process this file. No error message is found."
                        End If
                    End If
                    chapterErrorList.Add(chapterError)
                End If
            Catch ex As Exception

            End Try
        Next

        Return chapterErrorList
    End Function

    ''' <summary>
    ''' Add a category and its parents into a list.
    ''' </summary>
    ''' <param name="category"></param>
    ''' <param name="categoryList"></param>
    ''' <remarks></remarks>
    Private Sub AddCategoriesToList(ByVal category As CvCate(Of CvdbRecordWithChapter), categoryList As List(Of CvCate(Of CvdbRecordWithChapter)))
        ' Recursion stops at a Nothing parent or a negative ID, and that category is not
        ' added. For example, 7 under 3 under -1 adds 7, then 3.
        If category IsNot Nothing AndAlso category.ID >= 0 Then
            categoryList.Add(category)

            ' Add all parent categories to the list if the category is not root.
            AddCategoriesToList(category.Parent, categoryList)
        End If
    End Sub
End Class
