' Extension methods on LibraryDataSource that read rows from its RawData tables and turn them into
' typed dictionaries keyed by ID, using the CvdbReader transforms. GetRecordList picks video rows
' whose CategoryID is a key of the given category dictionary. The dictionary it returns fits as
' the recordList argument of the chapter, image, learning-object and resource builders, each of
' which joins its own table on a foreign-key column against those record IDs. Every builder after
' GetRecordList drops rows whose transform returns Nothing and keeps only the first item per ID.
' All but the lesson builder then set Path from BinaryDirPath, a per-kind subfolder, the ID and
' the Extension.
Imports System.Runtime.CompilerServices
Imports ElvaRia.Data.Local
Imports ElvaRiaPackageUtil
Imports ElvaRiaPackageUtil.ElvaRiaVideo
Imports ElvaRiaPackageUtil.ClkPackage

Module LibraryDataSourceExtension
  
  <Extension()>
  Public Function GetRecordList(Of TCvdbCategory As ICvCategory, TCvdbRecord As {New, ICvdbRecord})(ByVal datasource As LibraryDataSource, ByVal categoryList As Dictionary(Of Integer, TCvdbCategory)) As Dictionary(Of Integer, TCvdbRecord)
    Dim videoRows As IEnumerable(Of CV_VideosRow) = Nothing
    With datasource.RawData
      ' The join is an inner join against unique keys, so each video row appears at most once. The
      ' query is deferred and runs only when GetRecordMainInfo enumerates it.
      Dim rs = From videoRow In .CV_Videos
                Join categoryId In categoryList.Keys
                On videoRow.CategoryID Equals categoryId
                Select videoRow
      videoRows = rs
    End With

    ' The Join of query syntax needs equal types, so CategoryID is compared to the Integer keys
    ' directly.
    Dim returnList = datasource.GetRecordMainInfo(Of TCvdbRecord)(videoRows)

    Return returnList.ToDictionary(Function(r) r.ID)
  End Function

  <Extension()>
  Public Function GetAudioChapterList(Of TCvdbRecord As ICvdbRecord, TCvdbChapter As {New, Audio})(ByVal datasource As LibraryDataSource, ByVal recordList As Dictionary(Of Integer, TCvdbRecord)) As Dictionary(Of Integer, TCvdbChapter)
    Dim returnList As New Dictionary(Of Integer, TCvdbChapter)

    Dim audioRows As IEnumerable(Of CV_AudioChaptersRow) = Nothing
    With datasource.RawData
      ' Chapters are matched by AudioID against the record IDs, so audio chapters of records
      ' outside recordList are never read.
      Dim rs = From audioRow In .CV_AudioChapters
                Join recordId In recordList.Keys
                On audioRow.AudioID Equals recordId
                Select audioRow

      audioRows = rs
    End With

    '------------------------------
    'Looping

    For Each audioRow In audioRows
      ' A transform result of Nothing means the row could not be turned into a chapter, and the
      ' row is skipped.
      Dim audioChapter As TCvdbChapter = CvdbReader.TransformAudioChapterInfo(Of TCvdbChapter)(audioRow)
      If audioChapter Is Nothing Then Continue For
      ' The first chapter seen for an ID wins, and later rows with the same ID are dropped instead
      ' of making Add throw.
      If returnList.ContainsKey(audioChapter.ID) = True Then Continue For

      '================================================
      'Update File Path

      audioChapter.Path = String.Format("{0}{1}{2}{3}", datasource.BinaryDirPath, "Audio\", audioChapter.ID, audioChapter.Extension)

      ' No separator is inserted between the parts, so BinaryDirPath must end with one and
      ' Extension must carry its dot. For example, ID 42 with Extension ".mp3" gives BinaryDirPath
      ' followed by "Audio\42.mp3".
      returnList.Add(audioChapter.ID, audioChapter)
    Next
    '------------------------------

    Return returnList
  End Function

  <Extension()>
  Public Function GetImageFileList(Of TCvdbRecord As ICvdbRecord, TCvdbChapter As {New, ClkPackage.Image})(ByVal datasource As LibraryDataSource, ByVal recordList As Dictionary(Of Integer, TCvdbRecord)) As Dictionary(Of Integer, TCvdbChapter)
    Dim returnList As New Dictionary(Of Integer, TCvdbChapter)

    Dim imageRow As IEnumerable(Of CV_ImageFilesRow) = Nothing
    With datasource.RawData
      ' Image rows are matched by ImageID against the record IDs.
      Dim rs = From i In .CV_ImageFiles
                Join recordId In recordList.Keys
                On i.ImageID Equals recordId
                Select i

      imageRow = rs
    End With

    '------------------------------
    'Looping

    For Each row In imageRow
      Dim imageFile As TCvdbChapter = CvdbReader.TransformImageCollectionInfo(Of TCvdbChapter)(row)
      If imageFile Is Nothing Then Continue For
      ' As with audio, duplicates by ID keep the first transformed item. The file path uses the
      ' "Images\" subfolder in the same layout.
      If returnList.ContainsKey(imageFile.ID) = True Then Continue For

      '================================================
      'Update File Path

      imageFile.Path = String.Format("{0}{1}{2}{3}", datasource.BinaryDirPath, "Images\", imageFile.ID, imageFile.Extension)

      returnList.Add(imageFile.ID, imageFile)
    Next
    '------------------------------

    Return returnList
  End Function

  <Extension()>
  Public Function GetLearningObjectList(Of TCvdbRecord As ICvdbRecord, TCvdbChapter As {New, ClkPackage.LearningObject})(ByVal datasource As LibraryDataSource, ByVal recordList As Dictionary(Of Integer, TCvdbRecord)) As Dictionary(Of Integer, TCvdbChapter)
    Dim returnList As New Dictionary(Of Integer, TCvdbChapter)

    Dim loRows As IEnumerable(Of CV_LearningObjectFilesRow) = Nothing
    With datasource.RawData
      ' Learning-object rows are matched by LearningObjectID against the record IDs, and their
      ' files sit under "LearningObjects\".
      Dim rs = From lo In .CV_LearningObjectFiles
                Join recordId In recordList.Keys
                On lo.LearningObjectID Equals recordId
                Select lo

      loRows = rs
    End With

    '------------------------------
    'Looping

    For Each row In loRows
      Dim LO As TCvdbChapter = CvdbReader.TransformLearningObjectInfo(Of TCvdbChapter)(row)
      If LO Is Nothing Then Continue For
      If returnList.ContainsKey(LO.ID) = True Then Continue For

      '================================================
      'Update File Path

      LO.Path = String.Format("{0}{1}{2}{3}", datasource.BinaryDirPath, "LearningObjects\", LO.ID, LO.Extension)

      returnList.Add(LO.ID, LO)
    Next
    '------------------------------

    Return returnList
  End Function

  <Extension()>
  Public Function GetLessonList(Of TCvdbLesson As {New, CvLesson})(ByVal datasource As LibraryDataSource) As Dictionary(Of Integer, TCvdbLesson)
    Dim lessonRows As IEnumerable(Of CV_LessonsRow) = Nothing
    Dim returnList As New Dictionary(Of Integer, TCvdbLesson)

    With datasource.RawData
      ' Sorting by Name and then LessonID fixes which row wins when two rows transform to the same
      ' lesson ID. The one earliest in that order is kept.
      Dim rs = From lessonRow In .CV_Lessons
                Order By lessonRow.Name, lessonRow.LessonID
                Select lessonRow
      lessonRows = rs
    End With

    '------------------------------
    'Looping

    For Each lessonRow In lessonRows
      Dim lesson As TCvdbLesson = CvdbReader.TransformLessonInfo(Of TCvdbLesson)(lessonRow)
      If lesson Is Nothing Then Continue For
      If returnList.ContainsKey(lesson.ID) = True Then Continue For

      returnList.Add(lesson.ID, lesson)
    Next
    '------------------------------

    Return returnList
  End Function

  <Extension()>
  Public Function GetResourceList(Of TCvdbRecord As ICvdbRecord, TCvdbResource As {New, Resource})(ByVal datasource As LibraryDataSource, ByVal recordList As Dictionary(Of Integer, TCvdbRecord)) As Dictionary(Of Integer, TCvdbResource)
    Dim returnList As New Dictionary(Of Integer, TCvdbResource)

    Dim resourceRows As IEnumerable(Of CV_ResourcesRow) = Nothing
    With datasource.RawData
      ' Resources hang off videos, so the join uses VideoID. Their files are placed under
      ' "Resources\".
      Dim rs = From resourceRow In .CV_Resources
                Join recordId In recordList.Keys
                On resourceRow.VideoID Equals recordId
                Select resourceRow

      resourceRows = rs
    End With

    '------------------------------
    'Looping

    For Each resourceRow In resourceRows
      Dim resourceFile As TCvdbResource = CvdbReader.TransformResourceInfo(Of TCvdbResource)(resourceRow)
      If resourceFile Is Nothing Then Continue For
      If returnList.ContainsKey(resourceFile.ID) = True Then Continue For

      '================================================
      'Update File Path

      resourceFile.Path = String.Format("{0}{1}{2}{3}", datasource.BinaryDirPath, "Resources\", resourceFile.ID, resourceFile.Extension)

      returnList.Add(resourceFile.ID, resourceFile)
    Next
    '------------------------------

    Return returnList
  End Function

  <Extension()>
  Public Function GetVideoChapterList(Of TCvdbRecord As ICvdbRecord, TCvdbChapter As {New, Chapter})(ByVal datasource As LibraryDataSource, ByVal recordList As Dictionary(Of Integer, TCvdbRecord)) As Dictionary(Of Integer, TCvdbChapter)
    Dim returnList As New Dictionary(Of Integer, TCvdbChapter)

    Dim videoRows As IEnumerable(Of CV_VideoChaptersRow) = Nothing
    With datasource.RawData
      ' Video chapters are matched by VideoID. Their files go under "Files\", not a subfolder
      ' named after the kind.
      Dim rs = From videoRow In .CV_VideoChapters
                Join recordId In recordList.Keys
                On videoRow.VideoID Equals recordId
                Select videoRow

      videoRows = rs
    End With

    '------------------------------
    'Looping

    For Each videoRow In videoRows
      Dim videoChapter As TCvdbChapter = CvdbReader.TransformVideoChapterInfo(Of TCvdbChapter)(videoRow)
      If videoChapter Is Nothing Then Continue For
      If returnList.ContainsKey(videoChapter.ID) = True Then Continue For

      '================================================
      'Update File Path

      videoChapter.Path = String.Format("{0}{1}{2}{3}", datasource.BinaryDirPath, "Files\", videoChapter.ID, videoChapter.Extension)

      '================================================
      'Subtitle

      If videoChapter.SubtitleAvailable = True Then
        ' Subtitle lookup runs only for chapters flagged SubtitleAvailable, and it receives the
        ' chapter after its Path has been assigned. Otherwise SubtitleFile keeps whatever the
        ' transform set.
        videoChapter.SubtitleFile = CvdbReader.GetChapterSubtitleInfo(datasource.BinaryDirPath, videoChapter)
      End If

      returnList.Add(videoChapter.ID, videoChapter)
    Next
    '------------------------------

    Return returnList
  End Function

End Module
