' Builds an in-memory snapshot of the local library from a library data source, and keeps a shared
' copy with a change notification. CreateDataSource fills a data source with the binary directory
' and database paths from the current state. GetLibraryDataCollection reads categories, records,
' video and audio chapters and series from that source, then links categories to records. The
' source-changing handler stores a freshly built collection. The source-changed handler relays
' through OnDataChanged, which raises DataChanged only while RaiseDataChangedEvent is True.
' CvLibraryDataProvider passes source changes straight to its base class.
Imports ElvaRia.Data.Local
Imports ElvaRiaPackageUtil
Imports ElvaRiaPackageUtil.CvDbConstants
Imports ElvaRia.Upload.Manager.ManagerConstants

Class CvLibraryData

#Region "Event"
    <Obsolete("Don't use this class. It is not good for data sync.")>
    Public Shared Event DataChanged As EventHandler
#End Region

#Region "Property"
    <Obsolete("Don't use this class. It is not good for data sync.")>
    Public Shared Property LibraryDataManager As CvLibraryDataProvider
    ''' <summary>
    ''' OnDataChanged checks this gate. A Boolean property starts as False, so DataChanged stays
    ''' silent until a caller sets it.
    ''' </summary>
    <Obsolete("Don't use this class. It is not good for data sync.")>
    Public Shared Property RaiseDataChangedEvent As Boolean
    <Obsolete("Don't use this class. It is not good for data sync.")>
    Public Shared Property LibraryDataCollection As CvLibraryDataCollection
#End Region

#Region "Constants"
    <Obsolete("Don't use this class. It is not good for data sync.")>
    Private Const LIBRARY_UPDATE_LOCK_TIMEOUT As Integer = 0
    <Obsolete("Don't use this class. It is not good for data sync.")>
    Private Const LIBRARY_READ_LOCK_TIMEOUT As Integer = 0
#End Region

    Shared Sub New()
        Dim currentState As CvState
        currentState = CvState.GetCurrentState
    End Sub

    <Obsolete("Don't use this class. It is not good for data sync.")>
    Public Shared Sub RefreshCachedData()
        ' LibraryDataManager gets no value in this class, so it must be assigned before this call.
        LibraryDataManager.GetLibraryDataSource()
    End Sub

    <Obsolete("Don't use this class. It is not good for data sync.")>
    Protected Shared Sub OnDataChanged(sender As Object, e As EventArgs)
        If RaiseDataChangedEvent Then
            RaiseEvent DataChanged(sender, e)
        End If
    End Sub

    <Obsolete("Don't use this class. It is not good for data sync.")>
    Private Shared Sub LibraryDataMgr_DataSourceChanging(sender As Object, e As LibraryDataProvider(Of CvLibraryDataSource).DataSourceChangingEventArgs)
        ' Any exception while building the collection is logged, and the previous
        ' LibraryDataCollection stays in place.
        Try
            ' The collection is assigned only after the whole build succeeds, so a partly built
            ' collection never replaces the stored one.
            LibraryDataCollection = GetLibraryDataCollection(e.NewDataSource)
        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while building the library data collection.", "{AF3B00E7-DCFE-41DA-ADDC-B24026CC419C}")
        End Try
    End Sub

    <Obsolete("Don't use this class. It is not good for data sync.")>
    Private Shared Sub LibraryDataMgr_DataSourceChanged(sender As Object, e As LibraryDataProvider(Of CvLibraryDataSource).DataSourceChangedEventArgs)
        ' Relays the changed-source notification and passes the provider's sender and arguments
        ' through unchanged.
        OnDataChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Passes Nothing to the constructor and takes both paths from a fresh CvState.GetCurrentState
    ''' snapshot, so later state changes need a new call.
    ''' </summary>
    Public Shared Function CreateDataSource() As CvLibraryDataSource
        Dim currentState As CvState
        currentState = CvState.GetCurrentState

        Dim datasource As New CvLibraryDataSource(Nothing)
        datasource.BinaryDirPath = currentState.BinaryDirPath
        datasource.DatabaseFilePath = currentState.DatabaseFilePath
        Return datasource
    End Function

    ''' <summary>
    ''' Order matters here. RecordList is fetched first because both chapter queries take it as
    ''' input, and linking runs last so it sees the complete category and record dictionaries.
    ''' </summary>
    Public Shared Function GetLibraryDataCollection(ByVal datasource As CvLibraryDataSource) As CvLibraryDataCollection
        Dim libraryDataCollection As New CvLibraryDataCollection
        libraryDataCollection.CategoryList = datasource.GetLibraryCategoryList(Of CvCate(Of CvdbRecordWithChapter))()
        libraryDataCollection.RecordList = datasource.GetRecordList(Of CvdbRecordWithChapter)
        libraryDataCollection.ChapterList = datasource.GetVideoChapterList(Of CvdbRecordWithChapter)(libraryDataCollection.RecordList)
        libraryDataCollection.AudioChapterList = datasource.GetAudioChapterList(Of CvdbRecordWithChapter)(libraryDataCollection.RecordList)
        libraryDataCollection.SeriesList = datasource.GetSeriesList()
        CvLibraryDataSource.LinkCategoriesWithCvdbRecords(Of CvdbRecordWithChapter)(libraryDataCollection.CategoryList, libraryDataCollection.RecordList)
        Return libraryDataCollection
    End Function

End Class

<Obsolete("Don't use this class. It is not good for data sync.")>
Friend Class CvLibraryDataProvider
    Inherits LibraryDataProvider(Of CvLibraryDataSource)

    ''' <summary>
    ''' The override only calls the base, so the base behaviour for source changes stays the same.
    ''' </summary>
    Protected Overrides Sub OnDataSourceChanging(ByVal e As LibraryDataProvider(Of CvLibraryDataSource).DataSourceChangingEventArgs)
        MyBase.OnDataSourceChanging(e)
    End Sub
End Class

''' <summary>
''' Every dictionary is keyed by Integer and starts empty rather than Nothing, so code reading a
''' collection that was never filled still finds usable lists.
''' </summary>
Friend Class CvLibraryDataCollection
    Public Property CategoryList As New Dictionary(Of Integer, CvCate(Of CvdbRecordWithChapter))
    Public Property SeriesList As New Dictionary(Of Integer, CvSeries)
    Public Property RecordList As New Dictionary(Of Integer, CvdbRecordWithChapter)
    Public Property ChapterList As New Dictionary(Of Integer, CvdbVideoChapter(Of CvdbRecordWithChapter))
    Public Property AudioChapterList As New Dictionary(Of Integer, CvdbAudioChapter(Of CvdbRecordWithChapter))
End Class
