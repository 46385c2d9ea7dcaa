Imports ElvaRia.Upload.Components
Imports ElvaRia.Upload.Components.Controller.Database
Imports ElvaRia.Upload.Components.IPC
Imports ElvaRia.Upload.Components.IPC.ServiceIPC

''' <summary>
''' Filters the queued records for display and provides related services
''' </summary>
Friend Class CvQueueItemFilter
    Implements IDisposable
    Implements IServiceProvider

    Private disposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' Service container
    ''' </summary>
    Private services As System.ComponentModel.Design.ServiceContainer
    ''' <summary>
    ''' The filter options
    ''' </summary>
    Private filterOptions As QueueDisplayOptions
    Private libInfo As ILibraryInfo

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' Failures while disposing the container are swallowed, and the instance is marked
            ' disposed anyway.
            Try
                services.Dispose()
            Catch
            End Try

        End If
        ' Set outside the check so that repeated calls stay no-ops.
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Disposes this instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Gets the registered service
    ''' </summary>
    ''' <param name="serviceType">Registered service type</param>
    Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
        If services IsNot Nothing Then
            Return services.GetService(serviceType)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Initializes a new instance of the <see cref="CvQueueItemFilter"/> class.
    ''' </summary>
    ''' <param name="parentProvider">The parent service provider.</param>
    Sub New(ByVal parentProvider As IServiceProvider)
        services = New System.ComponentModel.Design.ServiceContainer(parentProvider)
        filterOptions = CType(0, QueueDisplayOptions)
        ' The library info held by CvState at construction is used for the whole life of this
        ' filter.
        libInfo = CvState.LibraryInfo
    End Sub

    ''' <summary>
    ''' Registers the queue filter.
    ''' </summary>
    ''' <param name="queueFilter">The queue filter.</param>
    Public Sub RegisterQueueFilter(ByVal queueFilter As IQueueFilter)
        If queueFilter IsNot Nothing Then
            ' The current option is taken immediately, so filtering applies before the first
            ' change event.
            filterOptions = queueFilter.SelectedOption
            ' Registering the same filter twice attaches the handler twice, and each unregister
            ' removes only one.
            AddHandler queueFilter.SelectedOptionChanged, AddressOf QueueFilter_SelectedOptionChanged
        End If
    End Sub

    ''' <summary>
    ''' Unregisters the queue filter.
    ''' </summary>
    ''' <param name="queueFilter">The queue filter.</param>
    Public Sub UnregisterQueueFilter(ByVal queueFilter As IQueueFilter)
        If queueFilter IsNot Nothing Then
            ' The last selected option stays in effect after unregistering.
            RemoveHandler queueFilter.SelectedOptionChanged, AddressOf QueueFilter_SelectedOptionChanged
        End If
    End Sub

    ''' <summary>
    ''' Determines whether the should display record.
    ''' </summary>
    ''' <param name="recordId">The record id.</param>
    ''' <param name="dataCollection">The data collection list.</param>
    ''' <returns>
    ''' <c>true</c> if should display record; otherwise, <c>false</c>.
    ''' </returns>
    Public Function ShouldDisplayRecord(ByVal recordId As Integer, ByVal dataCollection As CvLibraryDataCollection) As Boolean
        ' An id missing from the collection is never displayed.
        If dataCollection.RecordList.ContainsKey(recordId) Then
            Dim record As CvdbRecordWithChapter = dataCollection.RecordList(recordId)
            Return Me.ShouldDisplayRecord(record)
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Determines whether the should display record.
    ''' </summary>
    ''' <param name="record">The record.</param>
    ''' <returns>
    ''' <c>true</c> if should display record; otherwise, <c>false</c>.
    ''' </returns>
    Public Function ShouldDisplayRecord(ByVal record As CvdbRecordWithChapter) As Boolean
        ' Records with a non-positive ID are never displayed.
        If record Is Nothing OrElse record.ID <= 0 Then
            Return False
        End If

        'Determine whether it is Upload queue or Cache queue
        If filterOptions > CType(0, QueueDisplayOptions) Then
            If (filterOptions And QueueDisplayOptions.Upload) > 0 Then
                'Check whether the record needs to be uploaded
                If record.Synchronized AndAlso Not record.Uploaded Then
                    Return True
                ElseIf Not record.Synchronized AndAlso record.CompressError Then
                    'also shows records with compress error
                    Return True
                End If
            End If

            If (filterOptions And QueueDisplayOptions.Caching) > 0 Then
                'Check whether the record needs to be cached
                If record.Synchronized AndAlso record.Uploaded AndAlso Not record.CacheCreated Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Gets the empty queue message.
    ''' </summary>
    Public Function GetEmptyQueueMessage() As String
        'Get empty queue message based on the state of schedule service
        Dim EmptyQueueMessage As String = Nothing
        Dim scheduleEnabledFlag As Boolean? = ScheduleEnabled()
        ' Nothing means the online service is not installed, so only the generic message applies.
        If scheduleEnabledFlag Is Nothing Then
            EmptyQueueMessage = "There are no videos in the queue."
        ElseIf Not scheduleEnabledFlag Then
            EmptyQueueMessage = "There is no schedule set up."
        Else
            If (filterOptions And QueueDisplayOptions.Upload) > 0 AndAlso (filterOptions And QueueDisplayOptions.Caching) > 0 Then
                EmptyQueueMessage = "There are no videos in the queue."
            ElseIf (filterOptions And QueueDisplayOptions.Upload) > 0 Then
                EmptyQueueMessage = "There are no videos in the upload queue."
            ElseIf (filterOptions And QueueDisplayOptions.Caching) > 0 Then
                EmptyQueueMessage = "There are no videos in the caching queue."
            Else
                ' With neither queue flag set, the caller receives an empty message rather than
                ' Nothing.
                EmptyQueueMessage = String.Empty
            End If
        End If
        Return EmptyQueueMessage
    End Function

    ''' <summary>
    ''' Gets the queued record list.
    ''' </summary>
    ''' <param name="dataCollection">The data collection.</param>
    Public Function GetQueuedRecordList(ByVal dataCollection As CvLibraryDataCollection) As List(Of Integer)
        ' Gets the record list
        Dim scheduleEnabledFlag As Boolean? = ScheduleEnabled()
        ' Only an explicit False empties the queue. Nothing, meaning the online service is not
        ' installed, still builds both queues.
        If scheduleEnabledFlag IsNot Nothing AndAlso Not scheduleEnabledFlag Then
            Return New List(Of Integer)
        End If
        Dim recordIdList As New List(Of Integer)

        ' When the caching flag is set, a CacheDataManager must be reachable through this
        ' container or its parent, because it is used without a null check.
        Dim cacheManager As CacheDataManager = Me.GetService(Of CacheDataManager)()

        If (filterOptions And QueueDisplayOptions.Caching) > 0 Then
            Dim defaultLocation As DataLocations = CvState.GetCurrentState.DefaultOnlineLocation()
            Dim cachingQueueRecordIdList As New List(Of Integer)
            For Each record As CvdbRecordWithChapter In dataCollection.RecordList.Values
                Dim RecordId As Integer = record.ID
                ' Chapters belong to the record through RecordID. This deferred query rescans the
                ' whole chapter list for every record.
                Dim chapterList = From chapter As CvdbVideoChapter(Of CvdbRecordWithChapter) In dataCollection.ChapterList.Values Where chapter.RecordID = RecordId Select DirectCast(chapter, ElvaRiaPackageUtil.ClkPackage.Chapter)
                If Not cacheManager.RecordCachingProcessFinished(record.HomeStatus, chapterList, libInfo.BinaryDirPath, defaultLocation, libInfo.LocalCacheDirPath) Then
                    cachingQueueRecordIdList.Add(record.ID)
                End If
            Next
            recordIdList.AddRange(cachingQueueRecordIdList)
        End If

        ' Get the uploading queue
        If (filterOptions And QueueDisplayOptions.Upload) > 0 Then
            ' Get the uploading data list from the uploading queue
            Dim uploadingRecordList As List(Of Integer) = Nothing
            ' Unlike ShouldDisplayRecord, this does not add unsynchronized records that have a
            ' compress error.
            uploadingRecordList = (From record As CvdbRecordWithChapter In dataCollection.RecordList.Values Where record.Synchronized AndAlso Not record.Uploaded Select record.ID).ToList()
            recordIdList.AddRange(uploadingRecordList)
        End If
        ' Distinct keeps the first occurrence, so caching-queue ids stay ahead of upload-queue
        ' ids.
        recordIdList = recordIdList.Distinct().ToList()

        Return recordIdList
        End Function

    ''' <summary>
    ''' Gets the record state list.
    ''' </summary>
    ''' <param name="recordIdList">The record id list.</param>
    ''' <param name="dataCollection">The data collection.</param>
    Public Function GetRecordStateList(ByVal recordIdList As List(Of Integer), ByVal dataCollection As CvLibraryDataCollection) As List(Of Components.IPC.ServiceIPC.RecordState)
        'Get the current time, this means the display time is the time loop first detecting this record state
        Dim currentTime As Date = Date.Now
        Dim recordList As IEnumerable(Of CvdbRecordWithChapter) = Nothing
        Dim recordStateList As New List(Of RecordState)

        ' The join keeps the order of recordIdList and drops ids missing from RecordList. A
        ' duplicated id would yield the record twice.
        recordList = From recordId As Integer In recordIdList Join recordInfoPair As KeyValuePair(Of Integer, CvdbRecordWithChapter) In dataCollection.RecordList On recordId Equals recordInfoPair.Key Select recordInfoPair.Value

        ' Materialized once so both queue branches filter the same snapshot. The two filters
        ' differ on Uploaded, so a record gets at most one queued state.
        Dim records As List(Of CvdbRecordWithChapter) = recordList.ToList
        If (filterOptions And QueueDisplayOptions.Caching) > 0 Then

            ' The caching state uses the record flags, not the cache manager's result. Ids queued
            ' by GetQueuedRecordList that fail this flag test get no caching state.
            recordList = (From filterRecord As CvdbRecordWithChapter In records Where filterRecord.Synchronized AndAlso filterRecord.Uploaded AndAlso Not filterRecord.CacheCreated Select filterRecord Order By filterRecord.ID Descending Select filterRecord)
            Dim cachingRecordList As List(Of CvdbRecordWithChapter) = Me.OrderRecordList(recordList.ToList(), dataCollection)

            Dim skippedRecordCount As Integer = 0
            If cachingRecordList.Count > My.Settings.MaxRecordInQueue Then
                skippedRecordCount = cachingRecordList.Count - My.Settings.MaxRecordInQueue
            End If
            ' Only the last MaxRecordInQueue entries of the ordered list get a state, and the head
            ' is dropped. For example, 25 records with a maximum of 20 skip 5, so indexes 5 to 24
            ' are shown.
            For queueIndex As Integer = skippedRecordCount To cachingRecordList.Count - 1
                Dim message As String = "Queued for caching"
                Dim record As CvdbRecordWithChapter = cachingRecordList(queueIndex)
                Dim cachingState As New RecordState() With
                {
                    .ID = record.ID,
                    .Message = message,
                    .UpdateTime = currentTime
                }
                recordStateList.Add(cachingState)
            Next
        End If
        'Get the uploading queue
        If (filterOptions And QueueDisplayOptions.Upload) > 0 Then
            'Get the display uploading status
            recordList = (From filterRecord As CvdbRecordWithChapter In records Where filterRecord.Synchronized AndAlso Not filterRecord.Uploaded Select filterRecord Order By filterRecord.ID Descending Select filterRecord)
            Dim uploadingRecordList As List(Of CvdbRecordWithChapter) = Me.OrderRecordList(recordList.ToList(), dataCollection)
            'Make sure that only a some record's state generated for dispaly. 
            Dim skippedRecordCount As Integer = 0
            If uploadingRecordList.Count > My.Settings.MaxRecordInQueue Then
                skippedRecordCount = uploadingRecordList.Count - My.Settings.MaxRecordInQueue
            End If
            For queueIndex As Integer = skippedRecordCount To uploadingRecordList.Count - 1
                Dim message As String = "Queued for upload"
                Dim recordDM As CvdbRecordWithChapter = uploadingRecordList(queueIndex)
                Dim uploadState As New RecordState() With
                {
                    .ID = recordDM.ID,
                    .Message = message,
                    .UpdateTime = currentTime
                }
                recordStateList.Add(uploadState)
            Next
        End If

        Return recordStateList
    End Function

    ''' <summary>
    ''' Gets the record error state list.
    ''' </summary>
    ''' <param name="recordIdList">The record id list.</param>
    ''' <param name="dataCollection">The data collection.</param>
    Public Function GetRecordErrorStateList(ByVal recordIdList As List(Of Integer), ByVal dataCollection As CvLibraryDataCollection) As List(Of RecordState)
        'Get error state list
        Dim errorStateReader As New Controller.ProcessErrorStateReader()
        Dim errorStateList As List(Of ProcessError) = errorStateReader.GetStatesFromXml()
        Dim recordStateList As New List(Of RecordState)
        If My.Settings.ShowConversionError Then
            For Each errorState As ProcessError In errorStateList
                'Get the chapter of this error and display the corresponding record information
                If errorState.Object = ProcessError.ErrorObject.Chapter Then
                    ' Error ids are chapter ids. Errors whose chapter is not in the collection are
                    ' skipped.
                    If dataCollection.ChapterList.ContainsKey(errorState.ID) Then
                        Dim parentChapter As ElvaRiaPackageUtil.ICvdbChapter = dataCollection.ChapterList(errorState.ID)
                        If recordIdList.Contains(parentChapter.RecordID) AndAlso dataCollection.RecordList.ContainsKey(parentChapter.RecordID) Then
                            Dim errorRecord As CvdbRecordWithChapter = dataCollection.RecordList(parentChapter.RecordID)
                            ' This branch follows the current filter options through
                            ' ShouldDisplayRecord.
                            If errorRecord.CompressError AndAlso ShouldDisplayRecord(errorRecord) Then
                                'would display records with compress error
                                Dim recordErrorState As New RecordState() With
                                            {
                                                .ID = errorRecord.ID,
                                                .UpdateTime = errorState.UpdateTime,
                                                .Message = errorState.Message,
                                                .DirectLink = errorState.LogFilePath
                                            }
                                ' The time comes from the error entry, not from now. A record with
                                ' several failed chapters gets one state per error.
                                recordStateList.Add(recordErrorState)
                            End If
                        End If
                    End If
                End If
            Next
        Else
            For Each errorState As ProcessError In errorStateList
                'Get the chapter of this error and display the corresponding record information
                If errorState.Object = ProcessError.ErrorObject.Chapter Then
                    If dataCollection.ChapterList.ContainsKey(errorState.ID) Then
                        Dim parentChapter As ElvaRiaPackageUtil.ICvdbChapter = dataCollection.ChapterList(errorState.ID)
                        If recordIdList.Contains(parentChapter.RecordID) AndAlso dataCollection.RecordList.ContainsKey(parentChapter.RecordID) Then
                            Dim errorRecord As CvdbRecordWithChapter = dataCollection.RecordList(parentChapter.RecordID)
                            ' This branch ignores the filter options and shows only synchronized,
                            ' not-uploaded records with a compress error.
                            If errorRecord.Synchronized AndAlso Not errorRecord.Uploaded AndAlso errorRecord.CompressError Then
                                Dim recordErrorState As New RecordState() With
                                        {
                                            .ID = errorRecord.ID,
                                            .UpdateTime = errorState.UpdateTime,
                                            .Message = errorState.Message,
                                            .DirectLink = errorState.LogFilePath
                                        }
                                recordStateList.Add(recordErrorState)
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return recordStateList
    End Function

    ''' <summary>
    ''' Gets the dynamic record state.
    ''' </summary>
    ''' <param name="fileState">State of the file.</param>
    ''' <param name="dataCollection">The library data collection.</param>
    Public Function GetDynamicRecordState(ByVal fileState As Components.IPC.ServiceIPC.ProcessState, ByVal dataCollection As CvLibraryDataCollection) As RecordState
        ' fileState.ID is a chapter id, not a record id. It is mapped to its record through the
        ' chapter.
        If fileState Is Nothing OrElse Not dataCollection.ChapterList.ContainsKey(fileState.ID) Then
            Return Nothing
        End If
        Dim chapter = dataCollection.ChapterList(fileState.ID)
        Dim record = chapter.CvdbRecordWithChapter
        If record Is Nothing OrElse Not Me.ShouldDisplayRecord(record) Then
            Return Nothing
        End If
        Dim isProcessing As Boolean = False
        ' Any positive progress counts as processing regardless of the message.
        If fileState.Progress > 0 Then
            isProcessing = True
        ElseIf Not String.IsNullOrEmpty(fileState.Message) AndAlso fileState.Message.Contains("ing") Then
            isProcessing = True
        End If
        If isProcessing AndAlso chapter.CvdbRecordWithChapter IsNot Nothing Then
            Return New RecordState() With
            {
                .ID = chapter.CvdbRecordWithChapter.ID,
                .Message = "Processing",
                .UpdateTime = Date.Now
            }
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the synchronize settings.
    ''' </summary>
    Private Function GetSyncSettings() As Components.Data.Schedule.ScheduleSettings
        Using manager = New ElvaRia.Upload.Components.Data.Schedule.ScheduleManager()
            Dim scheduleFilePath As String = Nothing
            Try
                'Obtain the synchronization setting
                scheduleFilePath = Components.Data.Schedule.ScheduleManager.GetScheduleFilePath()
                If Not String.IsNullOrEmpty(scheduleFilePath) AndAlso System.IO.File.Exists(scheduleFilePath) Then
                    ' Returning inside Using still disposes the manager.
                    Return manager.GetScheduleSettings()
                End If
            Catch threadAbortEx As Threading.ThreadAbortException
                ' A thread abort is passed on instead of being logged as a read failure.
                Throw threadAbortEx
            Catch ex As Exception
                ' Any other failure is logged and the method returns Nothing, so the schedule
                ' reads as disabled.
                ManagerLogger.RecordMessage(ex, Nothing, "{7A55D2BF-BFC2-4F58-A013-C22B13AE67DA}")
            End Try
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Determines whether the schedule is enabled.
    ''' </summary>
    Private Function ScheduleEnabled() As Boolean?
        ' Nothing means there is no schedule to consult. Callers treat it differently from False.
        If Not libInfo.OnlineServiceInstalled Then
            Return Nothing
        End If

        Dim scheduleSettings As Components.Data.Schedule.ScheduleSettings = GetSyncSettings()

        ' Frequency is tested as a truth value. A missing schedule file or a read failure counts
        ' as disabled.
        If scheduleSettings IsNot Nothing AndAlso scheduleSettings.Frequency Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Orders the record by category.
    ''' </summary>
    ''' <param name="category">The category.</param>
    ''' <param name="sourceRecordList">The source record list.</param>
    ''' <param name="destRecordList">The dest record list.</param>
    ''' <param name="dataCollection">The data collection.</param>
    Private Sub OrderRecordByCategory(ByVal category As CvCate(Of CvdbRecordWithChapter), ByVal sourceRecordList As List(Of CvdbRecordWithChapter), _
                                      ByVal destRecordList As List(Of CvdbRecordWithChapter), ByVal dataCollection As CvLibraryDataCollection)
        ' Depth first. Children are visited by Title then ID, both descending, and each child's
        ' subtree records go in before the child's own records. Records whose CategoryID is the
        ' root itself, or a category not reachable from the root, are never added.
        Dim childCategoryList = From childCategoryInfoPair As KeyValuePair(Of Integer, CvCate(Of CvdbRecordWithChapter)) In dataCollection.CategoryList Where childCategoryInfoPair.Value.Parent IsNot Nothing AndAlso childCategoryInfoPair.Value.Parent.ID = category.ID
        For Each childCategoryInfo As CvCate(Of CvdbRecordWithChapter) In From childCategoryInfoPair As KeyValuePair(Of Integer, CvCate(Of CvdbRecordWithChapter)) In childCategoryList Order By childCategoryInfoPair.Value.Title Descending, childCategoryInfoPair.Value.ID Descending Select childCategoryInfoPair.Value
            'Recursively find the record of child categories
            OrderRecordByCategory(childCategoryInfo, sourceRecordList, destRecordList, dataCollection)
            'Add the records of this category into the list
            Dim categoryId As Integer = childCategoryInfo.ID
            Dim recordList = From recordInfoPair As KeyValuePair(Of Integer, CvdbRecordWithChapter) In dataCollection.RecordList Where recordInfoPair.Value.CategoryID = categoryId
            Dim sourceRecords = From recordInfoPair As KeyValuePair(Of Integer, CvdbRecordWithChapter) In recordList
                                Join record As CvdbRecordWithChapter In sourceRecordList
                                    On recordInfoPair.Key Equals record.ID
                                Order By record.Title Descending, record.ID Descending
                                Select record
            For Each record As CvdbRecordWithChapter In sourceRecords
                ' Contains keeps each record at most once in the output. It is a linear scan, so
                ' the cost grows with the size of the output list.
                If Not destRecordList.Contains(record) Then
                    destRecordList.Add(record)
                End If
            Next
        Next
    End Sub

    Private Function OrderRecordList(ByVal sourceRecordList As List(Of CvdbRecordWithChapter), ByVal dataCollection As CvLibraryDataCollection) As List(Of CvdbRecordWithChapter)
        Dim recordList As List(Of CvdbRecordWithChapter) = Nothing
        ' Category key 0 is treated as the root of the tree. Without it, the order falls back to
        ' ID descending.
        If dataCollection.CategoryList.ContainsKey(0) Then
            Dim rootCategory As CvCate(Of CvdbRecordWithChapter) = dataCollection.CategoryList(0)
            recordList = New List(Of CvdbRecordWithChapter)
            Me.OrderRecordByCategory(rootCategory, sourceRecordList, recordList, dataCollection)
        Else
            recordList = (From record As CvdbRecordWithChapter In sourceRecordList Order By record.ID Descending Select record).ToList()
        End If
        Return recordList
    End Function

    ''' <summary>
    ''' Handles the SelectedOptionChanged event of the QueueFilter control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub QueueFilter_SelectedOptionChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The sender must be an IQueueFilter, or the cast throws.
        Dim queueFilter As IQueueFilter = DirectCast(sender, IQueueFilter)
        Me.filterOptions = queueFilter.SelectedOption
    End Sub

End Class
