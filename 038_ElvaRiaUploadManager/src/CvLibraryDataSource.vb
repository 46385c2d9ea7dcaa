' Builds in-memory dictionaries of library records, video and audio chapters, and series from the
' RawData tables, and wires them together. GetRecordList produces records keyed by ID. Those
' dictionaries feed the chapter loaders, which attach each chapter to its record, and
' LinkCategoriesWithCvdbRecords, which attaches records to categories. Every list loader skips
' items whose ID is zero or below and keeps only the first item seen for a repeated ID, in the
' query's sort order. Home status is resolved by walking up category parents, and record counts
' are summed recursively down a category tree.
Imports ElvaRia.Data.Local
Imports ElvaRia.Upload.Components
Imports ElvaRiaPackageUtil
Imports ElvaRiaPackageUtil.ElvaRiaVideo

Friend Class CvLibraryDataSource
   Inherits DirectLibraryOnlineManagerDataSource
   Implements ILibraryDataSource

   ''' <summary>
   ''' Returned by GetDefaultHomeStatus when the walk reaches the root category (ID 0) or runs out
   ''' of parents.
   ''' </summary>
   Private Const DEFAULT_HOME_STATUS_DB As Integer = 0
   'the two object types we are interested in
   Private Shared DESIRED_OBJECT_TYPE_IDS() As Integer = {1, 3}
   <Obsolete("Don't use this class. It is not good for data sync.")> _
   Public Sub New()
      MyBase.New(Nothing)
   End Sub
   Public Sub New(ByVal parentProvider As System.IServiceProvider)
      MyBase.New(parentProvider)
   End Sub

   ''' <summary>
   ''' The library data provider loads each new source through this: all library videos.
   ''' </summary>
   Public Sub LoadLibraryContent() Implements ILibraryDataSource.LoadLibraryContent
      Me.LoadAllLibraryVideos()
   End Sub

   ''' <summary>
   ''' A category whose ID is in newCategoryList takes its home status from the nearest ancestor
   ''' that is not in the list. For example, category 7 is in the list and its parent 3 is not, so
   ''' the result is category 3's HomeStatus. newCategoryList must be non-null whenever a category
   ''' with a non-zero ID is reached.
   ''' </summary>
   Public Shared Function GetDefaultHomeStatus(ByVal category As ICvCategory, ByVal newCategoryList As List(Of Integer)) As Integer
      Dim result As Integer
      If category IsNot Nothing Then
         If category.ID = 0 Then
            result = DEFAULT_HOME_STATUS_DB
         Else
            If Not newCategoryList.Contains(category.ID) Then
               result = category.HomeStatus
            Else
               result = GetDefaultHomeStatus(category.Parent, newCategoryList)
            End If
         End If
      Else
         result = DEFAULT_HOME_STATUS_DB
      End If
      Return result
   End Function
   ''' <summary>
   ''' Records whose CategoryID has no entry in categoryList are skipped. The Contains check keeps a
   ''' repeated call from adding the same record twice.
   ''' </summary>
   Public Shared Sub LinkCategoriesWithCvdbRecords(Of T As ICvdbRecord)(ByVal categoryList As Dictionary(Of Integer, CvCate(Of T)), ByVal recordList As Dictionary(Of Integer, T))
      For Each record As KeyValuePair(Of Integer, T) In recordList
         If categoryList.ContainsKey(record.Value.CategoryID) Then
            Dim category As CvCate(Of T) = categoryList.Item(record.Value.CategoryID)
            If Not category.Records.Contains(record.Value) Then
               category.AddRecord(record.Value)
            End If
         End If
      Next
   End Sub

   ''' <summary>
   ''' The inner join with CV_Categories drops video rows whose CategoryID has no category row.
   ''' Sorting by title and then ID decides which row wins when two rows load to the same record ID.
   ''' </summary>
   Public Function GetRecordList(Of T As {ICvdbRecord, New})() As Dictionary(Of Integer, T)
      Dim query = From recordRow In RawData.CV_Videos _
             Where DESIRED_OBJECT_TYPE_IDS.Contains(recordRow.ObjectTypeID) _
             Join categoryRow In RawData.CV_Categories _
                 On recordRow.CategoryID Equals categoryRow.ID _
             Order By recordRow.VideoTitle, recordRow.ID _
             Select recordRow

      Dim result As New Dictionary(Of Integer, T)
      For Each recordRow As CV_VideosRow In query
         Dim record As New T
         CvdbReader.LoadCvDbRecordMainInfo(recordRow, record)
         ' Records that load with ID zero or below are left out, and a later duplicate never
         ' replaces the first one.
         If record.ID > 0 AndAlso Not result.ContainsKey(record.ID) Then
            result.Add(record.ID, record)
         End If
      Next
      Return result
   End Function

   ''' <summary>
   ''' Same loading rules as the parameterless overload, but the rows are filtered to one object
   ''' type, compared as an integer against ObjectTypeID.
   ''' </summary>
   Public Function GetRecordList(Of T As {ICvdbRecord, New})(ByVal objectType As ClkPackage.ObjectType) As Dictionary(Of Integer, T)
      Dim query = From recordRow In RawData.CV_Videos _
             Where recordRow.ObjectTypeID = objectType _
             Join categoryRow In RawData.CV_Categories _
                 On recordRow.CategoryID Equals categoryRow.ID _
             Order By recordRow.VideoTitle, recordRow.ID _
             Select recordRow

      Dim result As New Dictionary(Of Integer, T)
      For Each recordRow As CV_VideosRow In query
         Dim record As New T
         CvdbReader.LoadCvDbRecordMainInfo(recordRow, record)
         If record.ID > 0 AndAlso Not result.ContainsKey(record.ID) Then
            result.Add(record.ID, record)
         End If
      Next
      Return result
   End Function

   ''' <summary>
   ''' Only chapters whose VideoID is a key of recordList survive the join. Each accepted chapter is
   ''' added to its record's Chapters and linked back to it, so the records passed in are changed as
   ''' a side effect. recordList.Item throws if a chapter's RecordID is not a key.
   ''' </summary>
   Public Function GetVideoChapterList(Of T As {ICvdbRecordWithChapter})(ByVal recordList As Dictionary(Of Integer, T)) As Dictionary(Of Integer, CvdbVideoChapter(Of T))
      Dim result As New Dictionary(Of Integer, CvdbVideoChapter(Of T))
      'Retrieve all the chapters from CV_VideoChapters
      Dim query = From chapterRow In RawData.CV_VideoChapters _
                 Join recordID In recordList.Keys _
                     On chapterRow.VideoID Equals recordID _
                     Select chapterRow, recordID _
                     Order By chapterRow.VideoID, chapterRow.ChapterNumber, chapterRow.ID _
                     Select chapterRow

      For Each chapterRow As CV_VideoChaptersRow In query
         Dim chapter As CvdbVideoChapter(Of T) = CvdbReader.TransformVideoChapterInfo(Of CvdbVideoChapter(Of T))(chapterRow)
         If chapter IsNot Nothing AndAlso chapter.ID > 0 AndAlso Not result.Keys.Contains(chapter.ID) Then
            Dim record As ICvdbRecordWithChapter = recordList.Item(chapter.RecordID)
            record.Chapters.Add(chapter.ID, chapter)
            chapter.CvdbRecordWithChapter = record
            result.Add(chapter.ID, chapter)
         End If
      Next
      Return result
   End Function

   ''' <summary>
   ''' Audio counterpart of GetVideoChapterList, joined on AudioID. Its chapters go into the same
   ''' Chapters dictionary on each record.
   ''' </summary>
   Public Function GetAudioChapterList(Of T As {ICvdbRecordWithChapter})(ByVal recordList As Dictionary(Of Integer, T)) As Dictionary(Of Integer, CvdbAudioChapter(Of T))
      Dim result As New Dictionary(Of Integer, CvdbAudioChapter(Of T))
      'Retrieve all the chapters from CV_AudioChapters
      Dim query = From chapterRow In RawData.CV_AudioChapters _
                 Join recordID In recordList.Keys _
                     On chapterRow.AudioID Equals recordID _
                     Select chapterRow, recordID _
                     Order By chapterRow.AudioID, chapterRow.ChapterNumber, chapterRow.ID _
                     Select chapterRow
      For Each chapterRow As CV_AudioChaptersRow In query
         Dim chapter As CvdbAudioChapter(Of T) = CvdbReader.TransformAudioChapterInfo(Of CvdbAudioChapter(Of T))(chapterRow)
         If chapter IsNot Nothing AndAlso chapter.ID > 0 AndAlso Not result.Keys.Contains(chapter.ID) Then
            Dim record As ICvdbRecordWithChapter = recordList.Item(chapter.RecordID)
            record.Chapters.Add(chapter.ID, chapter)
            chapter.CvdbRecordWithChapter = record
            result.Add(chapter.ID, chapter)
         End If
      Next
      Return result
   End Function

   ''' <summary>
   ''' Series are ordered by title and then ID. Entries that are null, have ID zero or below, or
   ''' repeat an ID are skipped.
   ''' </summary>
   Public Function GetSeriesList() As Dictionary(Of Integer, CvSeries)
      Dim result As New Dictionary(Of Integer, CvSeries)
      Dim query = From seriesRow In RawData.CV_Series _
                  Order By seriesRow.SeriesTitle Ascending, seriesRow.ID Ascending _
                  Select seriesRow

      For Each seriesRow As CV_SeriesRow In query
         Dim series As CvSeries = CvdbReader.TransformSeriesInfo(Of CvSeries)(seriesRow)
         If series IsNot Nothing AndAlso series.ID > 0 AndAlso Not result.Keys.Contains(series.ID) Then
            result.Add(series.ID, series)
         End If
      Next

      Return result
   End Function

   ''' <summary>
   ''' Returns the category's direct record count plus the recursive counts of all its children. For
   ''' example, 2 direct records and children holding 3 and 1 give 6. If an exception occurs, it is
   ''' logged and the sum gathered so far is returned.
   ''' </summary>
   Public Function GetRecordCount(ByVal category As CvCate(Of CvdbRecordWithChapter), ByVal objectType As ClkPackage.ObjectType) As Integer

      Dim result As Integer = 0
      Dim iObjType As Integer = 1
      Try
         iObjType = objectType
         result = GetRecordCount(category.ID, iObjType)
         If category.Children IsNot Nothing AndAlso category.Children.Count > 0 Then
            For Each childCategory As CvCate(Of CvdbRecordWithChapter) In category.Children
               ' Each recursive call catches and logs its own failures, so one failing child adds
               ' 0 or a partial count rather than aborting the parent.
               result = result + GetRecordCount(childCategory, objectType)
            Next
         End If
      Catch ex As Exception
         ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{8E18E513-EE0F-4076-994D-FA6F7BFBC997}")
      End Try
      Return result
   End Function

   ''' <summary>
   ''' Counts CV_Videos rows with the given type and category directly. Unlike GetRecordList, there
   ''' is no join with CV_Categories. Returns 0 after logging if the query fails.
   ''' </summary>
   Private Function GetRecordCount(ByVal categoryId As Integer, ByVal objectType As Integer) As Integer
      Dim result As Integer = 0
      Try
         Dim query = From recordRow In RawData.CV_Videos _
                     Where recordRow.ObjectTypeID = objectType And recordRow.CategoryID = categoryId _
                     Select recordRow

         If query IsNot Nothing Then result = query.Count
      Catch ex As Exception
         ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{DAA6CD92-F741-45E9-A806-C9A7316BC147}")
      End Try
      Return result
   End Function
End Class
