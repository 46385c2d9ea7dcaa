Imports ElvaRia.Upload.Components.IPC.ServiceIPC
Imports ElvaRia.Data.Local.Controllers
Imports ElvaRia.Upload.Forms
Imports ElvaRia.Upload.Components
Imports ElvaRiaPackageUtil
Imports ElvaRia.CvControls
Imports ElvaRia.Data.Local

''' <summary>
''' Class contains a list of incompatible categories, records, record errors,
''' chapters, and chapter errors.
''' </summary>
''' <remarks></remarks>
Friend Class CvIncompatibleData
    ''' <summary>
    ''' These lists are not deduplicated. The Add methods append whatever they receive, so the
    ''' same ID can appear twice, and each Remove call drops only the first match.
    ''' </summary>
    Private categories As New List(Of CvCate(Of CvdbRecordWithChapter))
    Private records As New List(Of CvdbRecordWithChapter)
    Private recordErrors As New List(Of RecordState)
    Private chapterErrors As New List(Of ProcessError)

    ''' <summary>
    ''' Add categories to the list of incompatible category
    ''' </summary>
    ''' <param name="categoryList"></param>
    ''' <remarks></remarks>
    Public Sub AddCategories(categoryList As List(Of CvCate(Of CvdbRecordWithChapter)))
        ' The incoming list is appended as given, without checking for categories already
        ' held. A Nothing argument throws.
        Me.categories.AddRange(categoryList)
    End Sub

    ''' <summary>
    ''' Remove the incompatible category that has the matched categoryId
    ''' </summary>
    ''' <param name="categoryId"></param>
    ''' <remarks></remarks>
    Public Sub RemoveCategory(categoryId As Integer)
        ' Finds the first category with the ID by a linear scan. Nothing means no category
        ' matched.
        Dim category As CvCate(Of CvdbRecordWithChapter) = Me.categories.FirstOrDefault(Function(c As CvCate(Of CvdbRecordWithChapter)) c.ID = categoryId)

        ' If category found, remove it out of the list
        If category IsNot Nothing Then
            ' Removes one entry. A duplicate with the same ID stays, so ContainsCategory can
            ' still return True afterwards.
            Me.categories.Remove(category)
        End If
    End Sub

    ''' <summary>
    ''' Get the incompatible category with the matched categoryId
    ''' </summary>
    ''' <param name="categoryId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCategory(categoryId As Integer) As CvCate(Of CvdbRecordWithChapter)
        ' Returns Nothing when no category has the ID, so callers must check before using the
        ' result.
        Return Me.categories.FirstOrDefault(Function(c As CvCate(Of CvdbRecordWithChapter)) c.ID = categoryId)
    End Function

    ''' <summary>
    ''' Check if the category is listed in the list of incompatible categories
    ''' </summary>
    ''' <param name="categoryId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ContainsCategory(categoryId As Integer) As Boolean
        ' Check if the category is in the list
        Return Me.categories.FirstOrDefault(Function(c As CvCate(Of CvdbRecordWithChapter)) c.ID = categoryId) IsNot Nothing
    End Function

    ''' <summary>
    ''' Add records to the list of incompatible records
    ''' </summary>
    ''' <param name="recordList"></param>
    ''' <remarks></remarks>
    Public Sub AddRecords(recordList As List(Of CvdbRecordWithChapter))
        ' The incoming list is appended as given. A record added twice is held twice.
        Me.records.AddRange(recordList)
    End Sub

    ''' <summary>
    ''' Remove the incompatible record that has the matched recordId. 
    ''' </summary>
    ''' <param name="recordId"></param>
    ''' <remarks></remarks>
    Public Sub RemoveRecord(recordId As Integer)
        ' Finds the first record with the ID by a linear scan. Nothing means no record
        ' matched.
        Dim record As CvdbRecordWithChapter = Me.records.FirstOrDefault(Function(r As CvdbRecordWithChapter) r.ID = recordId)

        ' If record found, remove it out of the list
        If record IsNot Nothing Then
            ' Removes one entry. A duplicate record with the same ID stays in the list.
            Me.records.Remove(record)
        End If
    End Sub

    ''' <summary>
    ''' Get the incompatible record with the matched recordId. 
    ''' </summary>
    ''' <param name="recordId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRecord(recordId As Integer) As CvdbRecordWithChapter
        ' Returns Nothing when no record has the ID.
        Return Me.records.FirstOrDefault(Function(r As CvdbRecordWithChapter) r.ID = recordId)
    End Function

    ''' <summary>
    ''' Check if the record is listed in the list of incompatible records.
    ''' </summary>
    ''' <param name="recordId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ContainsRecord(recordId As Integer) As Boolean
        Return Me.records.FirstOrDefault(Function(r As CvdbRecordWithChapter) r.ID = recordId) IsNot Nothing
    End Function

    ''' <summary>
    ''' Add record errors to the list of incompatible record errors
    ''' </summary>
    ''' <param name="recordErrorList"></param>
    ''' <remarks></remarks>
    Public Sub AddRecordErrors(recordErrorList As List(Of RecordState))
        Me.recordErrors.AddRange(recordErrorList)
    End Sub

    ''' <summary>
    ''' Remove the incompatible record error that has the matched record errorId
    ''' </summary>
    ''' <param name="recordErrorId"></param>
    ''' <remarks></remarks>
    Public Sub RemoveRecordError(recordErrorId As Integer)
        ' Looks up the error's own ID, which need not equal any record's ID.
        Dim recordError As RecordState = Me.recordErrors.FirstOrDefault(Function(c As RecordState) c.ID = recordErrorId)

        If recordError IsNot Nothing Then
            ' Removes only the first error with this ID.
            Me.recordErrors.Remove(recordError)
        End If
    End Sub

    ''' <summary>
    ''' Get the incompatible record error with the matched record errorId. 
    ''' </summary>
    ''' <param name="recordErrorId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRecordError(recordErrorId As Integer) As RecordState
        ' Returns Nothing when no record error has the ID.
        Return Me.recordErrors.FirstOrDefault(Function(r As RecordState) r.ID = recordErrorId)
    End Function

    ''' <summary>
    ''' Check if the record error is listed in the list of incompatible record errors.
    ''' </summary>
    ''' <param name="recordErrorId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ContainsRecordError(recordErrorId As Integer) As Boolean
        Return Me.recordErrors.FirstOrDefault(Function(r As RecordState) r.ID = recordErrorId) IsNot Nothing
    End Function

    ''' <summary>
    ''' Add chapter errors to the list of incompatible chapter errors
    ''' </summary>
    ''' <param name="chapterErrorList"></param>
    ''' <remarks></remarks>
    Public Sub AddChapterErrors(chapterErrorList As List(Of ProcessError))
        Me.chapterErrors.AddRange(chapterErrorList)
    End Sub

    ''' <summary>
    ''' Remove the incompatible chapter error that has the matched chapter errorId. 
    ''' </summary>
    ''' <param name="chapterErrorId"></param>
    ''' <remarks></remarks>
    Public Sub RemoveChapterError(chapterErrorId As Integer)
        ' Errors built by the manager for an unreadable state file carry the chapter's ID, so
        ' they can be found by chapter ID.
        Dim chapterError As ProcessError = Me.chapterErrors.FirstOrDefault(Function(c As ProcessError) c.ID = chapterErrorId)

        If chapterError IsNot Nothing Then
            ' Removes only the first chapter error with this ID.
            Me.chapterErrors.Remove(chapterError)
        End If
    End Sub

    ''' <summary>
    ''' Get the incompatible chapter error with the matched chapter errorId. 
    ''' </summary>
    ''' <param name="chapterErrorId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetChapterError(chapterErrorId As Integer) As ProcessError
        ' Returns Nothing when no chapter error has the ID.
        Return Me.chapterErrors.FirstOrDefault(Function(r As ProcessError) r.ID = chapterErrorId)
    End Function

    ''' <summary>
    ''' Check if the chapter error is listed in the list of incompatible chapter errors. 
    ''' </summary>
    ''' <param name="chapterErrorId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ContainsChapterError(chapterErrorId As Integer) As Boolean
        Return Me.chapterErrors.FirstOrDefault(Function(r As ProcessError) r.ID = chapterErrorId) IsNot Nothing
    End Function
End Class
