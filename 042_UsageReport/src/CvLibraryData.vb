Imports ElvaRia.Data.Local
Imports ElvaRiaPackageUtil

''' <summary>
''' The library content (categories, records and their files, lessons) read from the library
''' database, shared by the whole program. Every list is keyed by ID.
''' </summary>
Friend Class CvLibraryData

    Public Shared Property CategoryList As New Dictionary(Of Integer, CvCategory)
    Public Shared Property RecordList As New Dictionary(Of Integer, CvdbRecord)
    Public Shared Property VideoChapterList As New Dictionary(Of Integer, ClkPackage.Chapter)
    Public Shared Property AudioChapterList As New Dictionary(Of Integer, ClkPackage.Audio)
    Public Shared Property ImageFileList As New Dictionary(Of Integer, ClkPackage.Image)
    Public Shared Property LearningObjectList As New Dictionary(Of Integer, ClkPackage.LearningObject)
    Public Shared Property ResourceList As New Dictionary(Of Integer, ClkPackage.Resource)
    Public Shared Property LessonList As New Dictionary(Of Integer, CvLesson)
    Public Shared Property DiscoveryLibrary As New CvDiscoveryLibrary

    ''' <summary>
    ''' Reads the library database again.
    ''' </summary>
    Public Shared Sub Refresh()
        Using datasource As New LibraryDataSource()
            datasource.DatabaseFilePath = CvLibraryServerInfo.DatabaseFilePath
            datasource.BinaryDirPath = CvLibraryServerInfo.BinaryDataPath
            datasource.LoadLibraryContent()
            Refresh(datasource)
        End Using
    End Sub

    ''' <summary>
    ''' Builds the lists from a loaded data source. The root (ID 0, no parent) is the parent of the
    ''' top-level categories, and its key lets the records at the top into RecordList.
    ''' </summary>
    Public Shared Sub Refresh(ByVal datasource As LibraryDataSource)
        Dim childParent As New Dictionary(Of Integer, Integer)
        Dim categories As New Dictionary(Of Integer, CvCategory)
        categories.Add(0, New CvCategory With {.ID = 0})
        For Each row In datasource.RawData.CV_Categories
            Dim category As CvCategory = CvdbReader.TransformCategoryInfo(Of CvCategory)(row, Nothing, childParent)
            If category IsNot Nothing AndAlso category.ID > 0 AndAlso Not categories.ContainsKey(category.ID) Then categories.Add(category.ID, category)
        Next
        For Each category In categories.Values
            If category.ID > 0 Then
                Dim parentId As Integer = childParent(category.ID)
                category.Parent = If(categories.ContainsKey(parentId), categories(parentId), New CvCategory With {.ID = parentId})
            End If
        Next

        Dim records As Dictionary(Of Integer, CvdbRecord) = datasource.GetRecordList(Of CvCategory, CvdbRecord)(categories)
        CategoryList = categories
        RecordList = records
        VideoChapterList = datasource.GetVideoChapterList(Of CvdbRecord, ClkPackage.Chapter)(records)
        AudioChapterList = datasource.GetAudioChapterList(Of CvdbRecord, ClkPackage.Audio)(records)
        ImageFileList = datasource.GetImageFileList(Of CvdbRecord, ClkPackage.Image)(records)
        LearningObjectList = datasource.GetLearningObjectList(Of CvdbRecord, ClkPackage.LearningObject)(records)
        ResourceList = datasource.GetResourceList(Of CvdbRecord, ClkPackage.Resource)(records)
        LessonList = datasource.GetLessonList(Of CvLesson)()
        Dim discovery As New CvDiscoveryLibrary
        discovery.RecordList = CvLibraryDataAccessor.GetDiscoveryRecordList(records)
        discovery.ChapterList = CvLibraryDataAccessor.GetDiscoveryChapterList(discovery.RecordList)
        DiscoveryLibrary = discovery
    End Sub

    ''' <summary>
    ''' The records that came from ElvaRia Discovery and their web-page resources (chapters).
    ''' </summary>
    Friend Class CvDiscoveryLibrary
        Public Property RecordList As New Dictionary(Of Integer, CvdbRecord)
        Public Property ChapterList As New Dictionary(Of Integer, ClkPackage.Resource)
    End Class
End Class
