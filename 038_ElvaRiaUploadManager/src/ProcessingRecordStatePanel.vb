' Shows the records in the upload and conversion queue in an XPTable, one indicator row per
' record. A full refresh runs on the thread pool. RefreshRecordState loads the library, asks
' queueItemFilter for the queued record IDs and builds static, error and current state lists.
' DisplayRecordStateSet then marshals to the UI thread and rebuilds the table. Between refreshes,
' the error and file-state receivers push single-row updates through the same
' UpdateRecordStateInfo gate. tableUpdateLock lets only one refresh run at a time, and
' rowUpdateLock, refilled by each refresh, decides which records may be updated at all.
Imports System.Threading
Imports ElvaRia.Data.Local.Controllers
Imports ElvaRiaPackageUtil
Imports ElvaRia.Upload.Components.IPC.ServiceIPC
Imports ElvaRia.Upload.Manager.ServiceIPC
Imports XPTable.Models

Partial Class ProcessingRecordStatePanel
    Inherits RecordStatePanel

#Region "Classes and properties"

    ''' <summary>
    ''' Bundles the three lists from one refresh so they can cross to the UI thread in a single
    ''' Invoke call.
    ''' </summary>
    Private Class RecordStateSet
        ''' <summary>
        ''' States from queueItemFilter.GetRecordStateList; their IDs also decide which rows are
        ''' inserted before any state is applied.
        ''' </summary>
        Public Property StaticStates As List(Of RecordState)
        ''' <summary>
        ''' Error states; for these, DirectLink carries a log file path rather than an upload link,
        ''' which DisplayRecordErrorStates relies on.
        ''' </summary>
        Public Property ErrorStates As List(Of RecordState)
        ''' <summary>
        ''' States read from serialized files by GetRecordCurrentStates; they are applied last, so
        ''' they override the static and error passes for the same record.
        ''' </summary>
        Public Property CurrentStates As List(Of RecordState)
    End Class

#End Region
#Region "Fields and properties"

    ''' <summary>
    ''' 0 when no refresh is running and 1 while RefreshRecordState owns the table; a refresh that
    ''' finds it at 1 is dropped, not queued.
    ''' </summary>
    Private tableUpdateLock As Integer
    ''' <summary>
    ''' Keys are the record IDs queued at the last refresh; a value is 1 while that row is being
    ''' updated and 0 otherwise. A record absent from it is never updated.
    ''' </summary>
    Private rowUpdateLock As Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Held around every lookup and flag change on rowUpdateLock in UpdateRecordStateInfo.
    ''' </summary>
    Private rowUpdateSync As New Object
    ''' <summary>
    ''' Decides which records count as queued, which are displayed and which empty-queue text is
    ''' shown; it is built with a reference to this panel.
    ''' </summary>
    Private queueItemFilter As CvQueueItemFilter

    ''' <summary>
    ''' Read by GetLogFilePath to choose where conversion log files are looked up.
    ''' </summary>
    Private libInfo As ILibraryInfo

#End Region
#Region "Constructor"

    ''' <summary>
    ''' rowUpdateLock starts empty, so UpdateRecordStateInfo returns Nothing for every record until
    ''' the first refresh fills it.
    ''' </summary>
    Public Sub New()
        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        tblVideoInfo.ForeColor = UiCss.NormalTextFontColor
        ' Attached here rather than in RegisterReceiver, so the double-click handler stays for the
        ' control's whole lifetime.
        AddHandler tblVideoInfo.CellDoubleClick, AddressOf tblVideoInfo_CellDoubleClick

        tableUpdateLock = 0

        libInfo = CvState.LibraryInfo

        rowUpdateLock = New Dictionary(Of Integer, Integer)
        queueItemFilter = New CvQueueItemFilter(Me)
    End Sub

#End Region
#Region "Action methods"

    ''' <summary>
    ''' The placeholder stays until a refresh finds no rows, when DisplayEmptyListMessage replaces
    ''' it with the filter's empty-queue text.
    ''' </summary>
    Public Overrides Sub LoadContent()
        MyBase.LoadContent()

        tblVideoInfo.NoItemsText = "Retrieving upload queue info..."

    End Sub

    ''' <summary>
    ''' Base receivers are registered first. Most services are looked up by type and skipped when
    ''' absent, and UnregisterReceiver removes each handler again in reverse order.
    ''' </summary>
    Protected Overrides Sub RegisterReceiver()
        MyBase.RegisterReceiver()

        Dim errorReceiver As ErrorStateReceiver = Me.GetServiceInType(Of ErrorStateReceiver)()
        If errorReceiver IsNot Nothing Then
            AddHandler errorReceiver.ErrorInfoReceived, AddressOf ErrorReceiver_OnErrorInfoReceived
        End If

        Dim fileInfoReceiver As FileStateReceiver = Me.GetServiceInType(Of FileStateReceiver)()
        If fileInfoReceiver IsNot Nothing Then
            AddHandler fileInfoReceiver.FileStateReceived, AddressOf FileInfoReceiver_OnFileStateReceived
        End If

        Dim optionPanelSwitcher As IOptionPanelSwither
        optionPanelSwitcher = Me.GetServiceInType(Of IOptionPanelSwither)()
        If optionPanelSwitcher IsNot Nothing Then
            AddHandler optionPanelSwitcher.SelectionChanged, AddressOf OptionPanelSwitcher_SelectionChanged
        End If

        Dim libChangeMonitor As CvLibraryDatabaseChangeMonitor
        libChangeMonitor = Me.GetServiceInType(Of CvLibraryDatabaseChangeMonitor)()
        AddHandler libChangeMonitor.DataChanged, AddressOf CvLibraryDatabaseChangeMonitor_DataChanged

        Dim queueFilter As IQueueFilter
        queueFilter = Me.GetServiceInType(Of IQueueFilter)()
        If queueFilter IsNot Nothing Then
            ' The queue filter is handed to queueItemFilter and also watched here;
            ' UnregisterReceiver detaches the handler before unregistering the filter, the reverse
            ' of this order.
            queueItemFilter.RegisterQueueFilter(queueFilter)
            AddHandler queueFilter.SelectedOptionChanged, AddressOf QueueFilter_SelectedOptionChanged
        End If

    End Sub

    ''' <summary>
    ''' Mirrors RegisterReceiver in reverse, so the base class is unregistered last.
    ''' </summary>
    Protected Overrides Sub UnregisterReceiver()
        Dim queueFilter As IQueueFilter
        queueFilter = Me.GetServiceInType(Of IQueueFilter)()
        If queueFilter IsNot Nothing Then
            RemoveHandler queueFilter.SelectedOptionChanged, AddressOf QueueFilter_SelectedOptionChanged
            queueItemFilter.UnregisterQueueFilter(queueFilter)
        End If

        Dim libChangeMonitor As CvLibraryDatabaseChangeMonitor
        libChangeMonitor = Me.GetServiceInType(Of CvLibraryDatabaseChangeMonitor)()
        RemoveHandler libChangeMonitor.DataChanged, AddressOf CvLibraryDatabaseChangeMonitor_DataChanged

        Dim optionPanelSwitcher As IOptionPanelSwither
        optionPanelSwitcher = Me.GetServiceInType(Of IOptionPanelSwither)()
        If optionPanelSwitcher IsNot Nothing Then
            RemoveHandler optionPanelSwitcher.SelectionChanged, AddressOf OptionPanelSwitcher_SelectionChanged
        End If

        Dim fileInfoReceiver As FileStateReceiver = Me.GetServiceInType(Of FileStateReceiver)()
        If fileInfoReceiver IsNot Nothing Then
            RemoveHandler fileInfoReceiver.FileStateReceived, AddressOf FileInfoReceiver_OnFileStateReceived
        End If

        Dim errorStateReceiver As ErrorStateReceiver = Me.GetServiceInType(Of ErrorStateReceiver)()
        If errorStateReceiver IsNot Nothing Then
            RemoveHandler errorStateReceiver.ErrorInfoReceived, AddressOf ErrorReceiver_OnErrorInfoReceived
        End If

        MyBase.UnregisterReceiver()
    End Sub

    ''' <summary>
    ''' Every row is created as ProcessStateInfoRowWithIndicator; the DirectCasts throughout this
    ''' class depend on that.
    ''' </summary>
    Protected Overrides Function CreateRecordRowInstance(ByVal record As ICvdbRecord) As ProcessStateInfoRow

        Return New ProcessStateInfoRowWithIndicator(record)

    End Function

    ''' <summary>
    ''' Returns the updated row only when an update actually ran. It returns Nothing for a missing
    ''' or non-positive ID, a record the filter hides, a record not queued at the last refresh, or a
    ''' row another thread is updating. Example: record 12 has flag 0, so CompareExchange sets it to
    ''' 1 and returns 0, and the update runs. A concurrent call for 12 sees 1 and returns Nothing,
    ''' so that update is lost rather than deferred.
    ''' </summary>
    Protected Overrides Function UpdateRecordStateInfo(ByVal state As RecordState, _
                                                       ByVal dataCollection As CvLibraryDataCollection) As ProcessStateInfoRow
        If state Is Nothing OrElse state.ID <= 0 Then
            Return Nothing
        End If

        If Not queueItemFilter.ShouldDisplayRecord(state.ID, dataCollection) Then
            Return Nothing
        End If

        Dim doUpdate As Boolean = False
        SyncLock rowUpdateSync
            If rowUpdateLock.ContainsKey(state.ID) Then
                ' The dictionary item is a property, so VB passes it ByRef by copying the value
                ' out and writing it back after the call; the surrounding SyncLock is what makes
                ' this check-and-set one step.
                doUpdate = (Interlocked.CompareExchange(rowUpdateLock(state.ID), 1, 0) = 0)
            Else
                doUpdate = False
            End If
        End SyncLock

        If doUpdate Then
            Try
                Dim record As ProcessStateInfoRowWithIndicator
                ' The base class applies the state to the row; the cast relies on
                ' CreateRecordRowInstance.
                record = DirectCast(MyBase.UpdateRecordStateInfo(state, dataCollection), ProcessStateInfoRowWithIndicator)
                If record Is Nothing Then
                    Return Nothing
                End If

                ' A non-empty DirectLink is treated as a finished upload: the indicator goes back
                ' to Normal, and an empty message on the state object is defaulted.
                If Not String.IsNullOrEmpty(state.DirectLink) Then
                    record.Indicator = ProcessStateInfoRowIndictor.Normal
                    If String.IsNullOrEmpty(state.Message) Then
                        state.Message = "Uploaded"
                    End If
                End If

                Return record

            Catch exception As System.Threading.ThreadAbortException
                Throw
            Catch exception As Exception
                ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(exception, Nothing, "{E4C547F5-2568-42CF-9918-C2E444DC1151}")
            Finally
                ' The flag is reset on every exit path. ContainsKey is checked again because a
                ' refresh may have swapped in a new rowUpdateLock without this ID while the update
                ' ran.
                SyncLock rowUpdateSync
                    If doUpdate AndAlso rowUpdateLock.ContainsKey(state.ID) Then
                        Interlocked.Exchange(rowUpdateLock(state.ID), 0)
                    End If
                End SyncLock
            End Try
        End If

        Return Nothing
    End Function

#End Region
#Region "Ui event methods"

    ''' <summary>
    ''' The cast assumes the clicked row came from CreateRecordRowInstance; the Finally always
    ''' restores the default cursor.
    ''' </summary>
    Private Sub tblVideoInfo_CellDoubleClick(ByVal sender As Object, ByVal e As XPTable.Events.CellMouseEventArgs)
        Dim row As ProcessStateInfoRowWithIndicator
        row = DirectCast(e.Cell.Row, ProcessStateInfoRowWithIndicator)
        Dim dataSource As CvLibraryDataSource = Nothing

        Try

        Finally
            If dataSource IsNot Nothing Then
                dataSource.Dispose()
            End If
            Me.Cursor = Cursors.Default
        End Try
    End Sub

#End Region
#Region "Receiver handler methods"

    ''' <summary>
    ''' Resolves the error to a record ID. Chapter errors are mapped through a temporary data
    ''' source, record errors use their ID directly, and other object types leave recId at 0.
    ''' </summary>
    Private Sub ErrorReceiver_OnErrorInfoReceived(ByVal sender As Object, ByVal e As ErrorStateReceivedEventArgs)
        Dim dataSource As CvLibraryDataSource = Nothing
        Try
            Dim errorInfo As ProcessError = e.ErrorInfo
            If errorInfo Is Nothing Then
                Exit Sub
            End If

            Dim recId As Integer = 0
            If errorInfo.Object = ProcessError.ErrorObject.Chapter Then
                Dim chapterId As Integer = errorInfo.ID
                ' The data source is only needed for the chapter-to-record lookup and is disposed
                ' in the Finally.
                dataSource = CvLibraryData.CreateDataSource()
                recId = dataSource.GetRecordIdByVideoChapterId(chapterId)

            ElseIf errorInfo.Object = ProcessError.ErrorObject.Record Then
                recId = errorInfo.ID
            End If

            ' Only a row already on screen is marked; an error for any other record shows up only
            ' when a later refresh brings it in through the error list.
            If recordStateRowList.ContainsKey(recId) Then
                Dim row As ProcessStateInfoRowWithIndicator
                row = DirectCast(recordStateRowList(recId), ProcessStateInfoRowWithIndicator)
                Dim logFilePath As String
                ' GetLogFilePath can return Nothing when no log file is found, leaving the row
                ' without a log path but still flagged as failed.
                logFilePath = GetLogFilePath(e.ErrorInfo.LogFilePath)
                row.LogFilePath = logFilePath
                row.Indicator = ProcessStateInfoRowIndictor.ErrorOccurred
            End If
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{549B4747-C937-4010-8506-107B34D37A97}")
        Finally
            If dataSource IsNot Nothing Then
                dataSource.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Goes through RefreshRecordStateInCurrentPanel, so a queue update triggers a refresh only
    ''' while the conversion-queue option is selected.
    ''' </summary>
    Private Sub QueueInfoReceiver_QueueInfoReceived(ByVal sender As Object, ByVal e As ProcessingQueueStateReceivedEventArgs)
        RefreshRecordStateInCurrentPanel()
    End Sub

    ''' <summary>
    ''' Caches the latest FileState per ID, then loads just that chapter and asks queueItemFilter
    ''' for a record state to push through the update gate. Every exception except a thread abort is
    ''' swallowed.
    ''' </summary>
    Private Sub FileInfoReceiver_OnFileStateReceived(ByVal sender As Object, ByVal e As FileStateReceivedEventArgs)
        Try
            ' Replace-or-add keeps exactly one cached FileState per ID; the same ID is used as the
            ' chapter ID below.
            If CvServiceStateCache.FileStates.ContainsKey(e.FileState.ID) Then
                CvServiceStateCache.FileStates(e.FileState.ID) = e.FileState
            Else
                CvServiceStateCache.FileStates.Add(e.FileState.ID, e.FileState)
            End If
            If e IsNot Nothing Then
                Dim chapterId As Integer = e.FileState.ID
                Dim datasource As CvLibraryDataSource = CvLibraryData.CreateDataSource()
                Try
                    ' Only this chapter is loaded, so the collection passed on holds just the data
                    ' for this one file state.
                    datasource.LoadVideoChapter(chapterId)
                    Dim dataCollection As CvLibraryDataCollection = CvLibraryData.GetLibraryDataCollection(datasource)

                    Dim recordState As RecordState
                    recordState = queueItemFilter.GetDynamicRecordState(e.FileState, dataCollection)
                    If recordState IsNot Nothing Then
                        ' The update is ignored unless the record was queued at the last refresh
                        ' and its row is not mid-update.
                        UpdateRecordStateInfo(recordState, dataCollection)
                    End If
                Finally
                    If datasource IsNot Nothing Then
                        datasource.Dispose()
                    End If
                End Try
            End If
        Catch exception As System.Threading.ThreadAbortException
            Throw
        Catch exception As Exception
            'Do nothing
        End Try

    End Sub

    ''' <summary>
    ''' Re-filters the rows already built, with no database reload.
    ''' </summary>
    Private Sub pnlRecordFilter_SelectedFiltersChanged(ByVal sender As Object, ByVal e As SelectedFiltersChangedEventArgs)
        ApplyFilter(e.NewFilters)
    End Sub

    Private Sub OptionPanelSwitcher_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        RefreshRecordStateInCurrentPanel()
    End Sub

    ''' <summary>
    ''' Events raised with no sender, or by this panel itself, are ignored, so the panel's own
    ''' database changes do not make it refresh itself.
    ''' </summary>
    Private Sub CvLibraryDatabaseChangeMonitor_DataChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If sender IsNot Nothing AndAlso sender IsNot Me Then
            RefreshRecordStateInCurrentPanel()
        End If
    End Sub

    ''' <summary>
    ''' Refreshes only when an option above 0 is selected, and queues the work directly without the
    ''' conversion-queue check in RefreshRecordStateInCurrentPanel. A sender of Nothing gives
    ''' Nothing and no refresh.
    ''' </summary>
    Private Sub QueueFilter_SelectedOptionChanged(ByVal sender As Object, ByVal e As EventArgs)

        Dim queueFilter As IQueueFilter = CType(sender, IQueueFilter)
        If queueFilter IsNot Nothing AndAlso (queueFilter.SelectedOption > 0) Then
            RefreshRecordStateInThread(New UserWorkItemState)
        End If

    End Sub

#End Region
#Region "Support methods"

    ''' <summary>
    ''' Invoke is synchronous, so the worker thread waits here, still holding tableUpdateLock, until
    ''' the UI thread has rebuilt the table. Rows are cleared, then created for the static records,
    ''' then filled by the static, error and current passes in that order. A later pass overwrites
    ''' an earlier one for the same record.
    ''' </summary>
    Private Sub DisplayRecordStateSet(ByVal stateSet As RecordStateSet, ByVal dataCollection As CvLibraryDataCollection)
        If Me.tblVideoInfo.InvokeRequired Then
            Me.tblVideoInfo.Invoke(New Action(Of RecordStateSet, CvLibraryDataCollection)(AddressOf DisplayRecordStateSet), stateSet, dataCollection)
            Return
        End If

        Try
            ' The table is disabled while rows are rebuilt and re-enabled in the Finally, even
            ' when a pass fails.
            Me.tblVideoInfo.Enabled = False

            recordStateRowList.Clear()

            tblMdlVideoInfo.Rows.Clear()

            Dim itemList As IEnumerable(Of Integer)
            ' Only static-state IDs get rows up front. Example: static IDs {12, 40} create rows 12
            ' and 40 before any state is applied.
            itemList = (From r In stateSet.StaticStates Select r.ID)
            Dim recordList As List(Of Integer)
            recordList = itemList.ToList()

            '' Create the row for any record that
            'doesn't have status
            InsertRecordRowIfNotExists(recordList, dataCollection)

            DisplayRecordStaticStates(stateSet.StaticStates, dataCollection)

            DisplayRecordErrorStates(stateSet.ErrorStates, dataCollection)

            DisplayRecordCurrentStates(stateSet.CurrentStates, dataCollection)

            DisplayEmptyListMessage()

        Catch exception As System.Threading.ThreadAbortException
            Throw
        Catch exception As Exception
            'Do nothing
        Finally
            Me.tblVideoInfo.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing or empty list does nothing; each state still has to pass the UpdateRecordStateInfo
    ''' gate.
    ''' </summary>
    Private Sub DisplayRecordStaticStates(ByVal staticStates As List(Of RecordState), ByVal dataCollection As CvLibraryDataCollection)
        Try
            If staticStates Is Nothing Then
                Exit Sub
            End If

            If staticStates.Count <= 0 Then
                Exit Sub
            End If

            For Each state As RecordState In staticStates
                UpdateRecordStateInfo(state, dataCollection)
            Next
        Catch exception As System.Threading.ThreadAbortException
            Throw
        Catch exception As Exception
            'Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' For error states, DirectLink holds the log path. It is saved and then blanked on the state
    ''' object itself, so UpdateRecordStateInfo does not take it as an upload link and set the
    ''' Normal indicator. The saved path is then resolved into the row, and the row is marked as
    ''' failed.
    ''' </summary>
    Private Sub DisplayRecordErrorStates(ByVal errorStates As List(Of RecordState), ByVal dataCollection As CvLibraryDataCollection)
        Try
            If errorStates Is Nothing Then
                Exit Sub
            End If

            If errorStates.Count <= 0 Then
                Exit Sub
            End If

            For Each state As RecordState In errorStates
                Dim directLink As String = state.DirectLink
                state.DirectLink = String.Empty
                Dim ret As ProcessStateInfoRowWithIndicator
                ret = DirectCast(UpdateRecordStateInfo(state, dataCollection), ProcessStateInfoRowWithIndicator)
                If ret IsNot Nothing Then
                    ret.LogFilePath = GetLogFilePath(directLink)
                    ret.Indicator = ProcessStateInfoRowIndictor.ErrorOccurred
                End If
            Next
        Catch exception As System.Threading.ThreadAbortException
            Throw
        Catch exception As Exception
            'Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' There is no Nothing check here: a Nothing list raises NullReferenceException, which the
    ''' general catch swallows.
    ''' </summary>
    Private Sub DisplayRecordCurrentStates(ByVal currentStates As List(Of RecordState), ByVal dataCollection As CvLibraryDataCollection)
        Try

            For Each state As RecordState In currentStates
                Dim result As ProcessStateInfoRowWithIndicator
                result = DirectCast(UpdateRecordStateInfo(state, dataCollection), _
                                    ProcessStateInfoRowWithIndicator)
                If result IsNot Nothing Then
                    ' GetRecordCurrentStates only returns states with a non-empty Message, so
                    ' Contains is not called on Nothing here.
                    If state.Message.Contains("Conversion failed") Then
                        result.Indicator = ProcessStateInfoRowIndictor.ErrorOccurred
                    End If
                End If
            Next
        Catch exception As System.Threading.ThreadAbortException
            Throw
        Catch exception As Exception
            'Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads each queued record's serialized state file and keeps a state only if it has a message
    ''' and no http link. It must also be a progress message containing "..." updated within the
    ''' last minute, or a "Conversion failed" message on a record whose chapter reports
    ''' CompressError. Example: "Converting..." updated 30 s ago is kept. At 2 minutes old, it falls
    ''' through to the failure check and is dropped.
    ''' </summary>
    Private Function GetRecordCurrentStates(ByVal recordList As List(Of Integer), _
                                        ByVal dataCollection As CvLibraryDataCollection) As List(Of RecordState)

        Dim retStateList As New List(Of RecordState)
        Dim serializer As New RecordStateSerializer
        For Each record As Integer In recordList
            Dim chapter As CvdbRecordWithChapter = Nothing
            If dataCollection.RecordList.ContainsKey(record) Then
                chapter = dataCollection.RecordList(record)
                Dim filePath As String = serializer.GetSerializedFilePath(record)
                If Not String.IsNullOrEmpty(filePath) AndAlso System.IO.File.Exists(filePath) Then
                    Try
                        Dim state As RecordState = serializer.DeserializeState(filePath)
                        If state Is Nothing OrElse String.IsNullOrEmpty(state.Message) Then
                            Continue For

                        End If

                        Dim curTime As DateTime = DateTime.Now
                        ' A DirectLink starting with "http" marks an uploaded record, and such
                        ' states are never added here.
                        If String.IsNullOrEmpty(state.DirectLink) OrElse (Not state.DirectLink.StartsWith("http")) Then
                            If state.Message.Contains("...") Then
                                ' UpdateTime plus one minute must still lie in the future; at
                                ' exactly one minute old, the state is no longer fresh.
                                If state.UpdateTime.AddMinutes(1) > curTime Then
                                    retStateList.Add(state)
                                    Continue For
                                End If
                            End If

                            ' Both conditions are required: a failure message without
                            ' CompressError on the chapter is dropped.
                            If chapter.CompressError AndAlso state.Message.Contains("Conversion failed") Then
                                retStateList.Add(state)
                            End If
                        End If
                    Catch ex As System.IO.IOException
                        ' Do nothing here
                    Catch ex As Exception
                        ' Do nothign here
                    End Try
                End If
            End If
        Next
        ' Records missing from the collection, lacking a state file or failing to read are skipped
        ' silently.
        Return retStateList

    End Function

    ''' <summary>
    ''' Leaves the current text alone when any row exists; otherwise shows the filter's empty-queue
    ''' message.
    ''' </summary>
    Private Sub DisplayEmptyListMessage()
        Try
            If tblMdlVideoInfo.Rows.Count > 0 Then
                Exit Sub
            End If

            Me.tblVideoInfo.NoItemsText = queueItemFilter.GetEmptyQueueMessage

        Catch exception As System.Threading.ThreadAbortException
            Throw
        Catch exception As Exception
            'Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Off the UI thread, it first sleeps 200 ms. It then proceeds only while workState.ID is at
    ''' least UserWorkItemState.CurrentId, so a request whose ID has fallen behind is dropped.
    ''' </summary>
    Private Sub RefreshRecordState(ByVal workState As UserWorkItemState)
        Try
            If Me.InvokeRequired Then
                Threading.Thread.Sleep(200)
            End If
        Catch
            'Do nothing
        End Try
        If workState.ID >= UserWorkItemState.CurrentId Then
            ' If another refresh holds the table, this one is dropped; the lock is released in the
            ' Finally only when this call took it.
            Dim lockTaken As Boolean = (Interlocked.CompareExchange(tableUpdateLock, 1, 0) = 0)
            If lockTaken Then
                Dim datasource As CvLibraryDataSource = Nothing
                Try
                    datasource = CvLibraryData.CreateDataSource()
                    ' Each refresh loads the whole library, not just the queued records.
                    datasource.LoadAllLibraryVideos()
                    Dim dataCollection As CvLibraryDataCollection = CvLibraryData.GetLibraryDataCollection(datasource)
                    Dim streamList As List(Of Integer) = queueItemFilter.GetQueuedRecordList(dataCollection)
                    ' ToDictionary sets each value to its own key, so the loop below resets them:
                    ' queued IDs {12, 40} give {12:12, 40:40}, then {12:0, 40:0}. Duplicate IDs
                    ' make ToDictionary throw, which the catch below logs, dropping this
                    ' refresh.
                    rowUpdateLock = streamList.ToDictionary(Function(r) r)
                    ' The keys are copied first, because setting dictionary values while
                    ' enumerating Keys directly invalidates the enumerator.
                    For Each Item As Integer In rowUpdateLock.Keys.ToList()
                        rowUpdateLock.Item(Item) = 0
                    Next
                    Dim staticStates As List(Of RecordState) = queueItemFilter.GetRecordStateList(streamList, dataCollection)
                    Dim errorStates As List(Of RecordState) = queueItemFilter.GetRecordErrorStateList(streamList, dataCollection)
                    Dim currentStates As List(Of RecordState) = GetRecordCurrentStates(streamList, dataCollection)
                    Dim stateSet As RecordStateSet = New RecordStateSet With {.StaticStates = staticStates, _
                                                                              .ErrorStates = errorStates, _
                                                                              .CurrentStates = currentStates}
                    ' Blocks until the UI thread finishes, so tableUpdateLock covers the display
                    ' as well as the data loading.
                    DisplayRecordStateSet(stateSet, dataCollection)
                Catch exception As System.Threading.ThreadAbortException
                    Throw
                Catch exception As Exception
                    ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(exception, Nothing, "{DB29B8C6-DD05-41E5-8C08-AFB5FEB709BF}")
                Finally
                    If datasource IsNot Nothing Then
                        datasource.Dispose()
                    End If
                    If lockTaken Then
                        Interlocked.Exchange(Me.tableUpdateLock, 0)
                    End If
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared entry point for service events; it creates a fresh UserWorkItemState for each
    ''' request.
    ''' </summary>
    Private Sub RefreshRecordStateInCurrentPanel()
        Dim optionPanelSwitcher As IOptionPanelSwither = Me.GetServiceInType(Of IOptionPanelSwither)()

        ' The panel refreshes only when the selected option has the ConversionQueue bit set.
        If optionPanelSwitcher IsNot Nothing AndAlso (optionPanelSwitcher.SelectedOption And PanelSelectionOptions.ConversionQueue) > 0 Then
            RefreshRecordStateInThread(New UserWorkItemState)
        End If

    End Sub

    ''' <summary>
    ''' Queues the refresh on the thread pool so event handlers return at once. The ID check is
    ''' repeated in RefreshRecordState after its delay.
    ''' </summary>
    Private Sub RefreshRecordStateInThread(ByVal workState As UserWorkItemState)
        If workState.ID >= UserWorkItemState.CurrentId Then
            ThreadPool.QueueUserWorkItem(AddressOf RefreshRecordState, workState)
        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing for an empty path. With the online service installed, the given path is used
    ''' only if the file exists. Otherwise, the file name is looked up in the conversion log folder
    ''' under the database directory, then the given path is tried. Example: "D:\x\conv_7.log" with
    ''' a database in C:\Lib is first sought as conv_7.log below C:\Lib\Logs. Nothing is returned if
    ''' neither file exists or the lookup throws.
    ''' </summary>
    Private Function GetLogFilePath(ByVal providedLogFilePath As String) As String
        If String.IsNullOrEmpty(providedLogFilePath) Then
            Return Nothing
        Else
            Dim retPath As String = Nothing
            If libInfo.OnlineServiceInstalled Then
                If System.IO.File.Exists(providedLogFilePath) Then
                    retPath = providedLogFilePath
                End If
            Else
                Dim fileName As String = System.IO.Path.GetFileName(providedLogFilePath)
                Try
                    Dim directory As String = System.IO.Path.GetDirectoryName(libInfo.DatabaseFilePath)
                    Dim logFilePath As String = System.IO.Path.Combine(String.Format("{0}\Logs\ElvaRia Online\Service\Video Conversion Logs\", directory), fileName)

                    If System.IO.File.Exists(logFilePath) Then
                        retPath = logFilePath
                    ElseIf System.IO.File.Exists(providedLogFilePath) Then
                        retPath = providedLogFilePath
                    End If

                Catch ex As Exception
                    'do nothing
                End Try
            End If

            Return retPath
        End If
    End Function

#Region "Old Code"

    ''' <summary>
    ''' Builds an "Uploaded" state for each queued record already marked Uploaded and pushes it. Its
    ''' non-empty home link makes UpdateRecordStateInfo set the Normal indicator.
    ''' </summary>
    Private Sub _LoadRecordStateFromFileState(ByVal processingRecordList As List(Of Integer), _
                                              ByVal dataCollection As CvLibraryDataCollection)
        Try
            For Each recordId As Integer In processingRecordList
                If Not dataCollection.RecordList.ContainsKey(recordId) Then
                    Continue For
                End If

                Dim record As CvdbRecordWithChapter = dataCollection.RecordList(recordId)
                If Not record.Uploaded Then
                    Continue For
                End If

                Dim state As New RecordState With {.ID = record.ID, _
                                                   .DirectLink = record.HomeDirectLink, _
                                                   .Message = "Uploaded", _
                                                   .UpdateTime = DateTime.Now}

                UpdateRecordStateInfo(state, dataCollection)

            Next

        Catch exception As System.Threading.ThreadAbortException
            Throw
        Catch exception As Exception
            'Do nothing
        End Try

    End Sub

    ''' <summary>
    ''' Walks the last received chapter state list and folds chapters into record states through
    ''' _GetRecordState. Every chapter it handles is recorded in processedChapterList, so each
    ''' record is evaluated once. Only records in processingRecordList are updated.
    ''' </summary>
    Private Sub _LoadRecordStateFromChapterState(ByVal processingRecordList As List(Of Integer), _
                                                ByVal dataCollection As CvLibraryDataCollection)
        Try
            If ProcessStateListReceiver.LastStateList IsNot Nothing AndAlso _
               ProcessStateListReceiver.LastStateList.ProcessStateList IsNot Nothing Then
                Dim processedChapterList As New List(Of Integer)
                For Each chapterInfoPair As KeyValuePair(Of Integer, ProcessState) In ProcessStateListReceiver.LastStateList.ProcessStateList
                    If Not processedChapterList.Contains(chapterInfoPair.Key) Then
                        Dim state As RecordState = _GetRecordState(chapterInfoPair.Key, _
                                                                   ProcessStateListReceiver.LastStateList.ProcessStateList, _
                                                                   processedChapterList, _
                                                                   dataCollection)

                        If state IsNot Nothing AndAlso _
                           processingRecordList.Contains(state.ID) AndAlso _
                           processingRecordList.Contains(state.ID) Then
                            UpdateRecordStateInfo(state, dataCollection)
                        End If
                    End If
                Next
            End If

        Catch exception As System.Threading.ThreadAbortException
            Throw
        Catch exception As Exception
            'Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Combines one record's chapter states into one record state, timed by its newest chapter. The
    ''' checks run in order: any "ing" or "started" message (ignoring case) gives Processing, then
    ''' all "uploaded" returns Nothing, then all "converted" gives Converted, then all "Queued"
    ''' (case-sensitive) gives Queued, and anything else gives Processing. Example: {"Queued",
    ''' "Queued"} gives Queued, while {"Queued", "Converted"} gives Processing.
    ''' </summary>
    Private Function _GetRecordState(ByVal chapterId As Integer, _
                                        ByVal chapterStateList As Dictionary(Of Integer, ProcessState), _
                                        ByVal processedChapterList As List(Of Integer), _
                                        ByVal dataCollection As CvLibraryDataCollection) As RecordState

        Dim recordId As Integer = 0
        Dim recordUpdateTime As DateTime = DateTime.MinValue
        Dim recordStateMessage As String = Nothing

        If Not dataCollection.ChapterList.ContainsKey(chapterId) Then
            Return Nothing
        End If

        recordId = dataCollection.ChapterList(chapterId).RecordID

        If Not dataCollection.RecordList.ContainsKey(recordId) Then
            Return Nothing
        End If

        Dim record As ICvdbRecordWithChapter = dataCollection.RecordList(recordId)

        Dim chapters As IEnumerable(Of KeyValuePair(Of Integer, ICvdbChapter))
        chapters = record.Chapters

        Dim chapterStates As IEnumerable(Of KeyValuePair(Of Integer, ProcessState))
        chapterStates = chapterStateList

        Dim latestChapterStates As IEnumerable(Of ProcessState)
        ' The join keeps only states whose key is one of this record's chapters, sorted newest
        ' first so that index 0 holds the latest update.
        latestChapterStates = From chapterStateInfoPair In chapterStates _
                          Join chapterInfo In chapters _
                          On chapterStateInfoPair.Key Equals chapterInfo.Key _
                          Order By chapterStateInfoPair.Value.UpdateTime.Ticks Descending _
                          Select chapterStateInfoPair.Value

        '' latestChapterStates may contains ChapterStates for state of sub
        '' media, but at the moment, there is no status for sub media.
        Dim chapterStateCollection As List(Of ProcessState)
        chapterStateCollection = latestChapterStates.ToList

        ' A record with no matching chapter states yields no state.
        If chapterStateCollection.Count = 0 Then
            Return Nothing
        End If

        For Each state As ProcessState In chapterStateCollection
            If Not processedChapterList.Contains(state.ID) Then
                processedChapterList.Add(state.ID)
            End If
        Next

        recordUpdateTime = chapterStateCollection(0).UpdateTime

        For Each chapterState As ProcessState In chapterStateCollection
            If String.IsNullOrEmpty(chapterState.Message) Then
                Continue For
            End If

            ' Any message containing "ing", such as Converting or Uploading, counts as Processing.
            If chapterState.Message.ToLower.Contains("ing") Then
                recordStateMessage = "Processing"
            ElseIf chapterState.Message.ToLower.Contains("started") Then
                recordStateMessage = "Processing"
            End If

            If Not String.IsNullOrEmpty(recordStateMessage) Then
                Exit For
            End If
        Next

        If String.IsNullOrEmpty(recordStateMessage) AndAlso chapterStateCollection.Count > 0 Then
            Dim allChapterUploaded As Boolean = True
            For Each chapterState As ProcessState In chapterStateCollection
                If Not chapterState.Message.ToLower.Contains("uploaded") Then
                    allChapterUploaded = False
                End If
            Next
            ' A fully uploaded record returns Nothing, so this path never produces an Uploaded
            ' state.
            If allChapterUploaded = True Then
                recordStateMessage = "Uploaded"
                Return Nothing
            End If
        End If

        If String.IsNullOrEmpty(recordStateMessage) AndAlso chapterStateCollection.Count > 0 Then
            Dim allChapterConverted As Boolean = True
            For Each chapterState As ProcessState In chapterStateCollection
                If Not chapterState.Message.ToLower.Contains("converted") Then
                    allChapterConverted = False
                End If
            Next
            If allChapterConverted = True Then
                recordStateMessage = "Converted"
            End If
        End If


        If String.IsNullOrEmpty(recordStateMessage) AndAlso chapterStateCollection.Count > 0 Then
            Dim allQueued As Boolean = True
            For Each chapterState As ProcessState In chapterStateCollection
                If Not chapterState.Message.Contains("Queued") Then
                    allQueued = False
                    Exit For
                End If
            Next
            If allQueued = True Then
                recordStateMessage = "Queued"
            End If
        End If

        If String.IsNullOrEmpty(recordStateMessage) AndAlso chapterStateCollection.Count > 0 Then
            recordStateMessage = "Processing"
        End If

        Dim recordState As New RecordState() With {.ID = recordId, .Message = recordStateMessage, .UpdateTime = recordUpdateTime}
        Return recordState

    End Function

#End Region

    ''' <summary>
    ''' A record must pass every filter; an empty filter list lets every row through.
    ''' </summary>
    Private Function FitIn(ByVal record As ICvdbRecord, _
                           ByVal filterList As List(Of IFilterData)) As Boolean

        For Each filter As IFilterData In filterList
            If Not filter.FilterMethod.Invoke(filter.Parameter, record) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the visible rows from recordStateRowList. Hidden rows stay in that list, so a later
    ''' filter change can show them again without a reload.
    ''' </summary>
    Private Sub ApplyFilter(ByVal filterList As List(Of IFilterData))
        Me.tblMdlVideoInfo.Rows.Clear()
        For Each rowInfoPair As KeyValuePair(Of Integer, ProcessStateInfoRow) In recordStateRowList
            Dim row As ProcessStateInfoRowWithIndicator = _
                DirectCast(rowInfoPair.Value, ProcessStateInfoRowWithIndicator)
            If FitIn(row, filterList) Then
                Me.tblMdlVideoInfo.Rows.Add(row)
            End If
        Next

    End Sub


#End Region

End Class
