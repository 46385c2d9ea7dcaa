' Shows recently uploaded videos by reading record states from XML and keeping those that have
' both a message and a direct link. It orders them by update time and rebuilds the table rows on
' the UI thread. Refreshes run on the thread pool, started from LoadContent and whenever the
' option switcher selection includes Summary. A refresh is skipped if its UserWorkItemState ID is
' below UserWorkItemState.CurrentId. The tableUpdateLock flag lets only one refresh rebuild the
' table at a time; an overlapping refresh is dropped, not queued.
Imports System.Threading
Imports XPTable.Events
Imports ElvaRia.Upload.Manager.Controller
Imports ElvaRia.Upload.Components.IPC
Imports ElvaRiaPackageUtil
Imports ElvaRia.Upload.Manager.Entities
Imports ElvaRia.Data.Local.Controllers

Friend Class SyncRecordStatePanel
    Inherits RecordStatePanel

    ''' <summary>
    ''' 0 means free and 1 means a refresh is running. It is only changed through Interlocked,
    ''' because pool threads race for it.
    ''' </summary>
    Private tableUpdateLock As Integer

    Sub New()
        InitializeComponent()
        tableUpdateLock = 0
        tblVideoInfo.ForeColor = UiCss.NormalTextFontColor
        AddHandler tblVideoInfo.CellDoubleClick, AddressOf tblVideoInfo_CellDoubleClick
    End Sub

    Public Overrides Sub LoadContent()
        MyBase.LoadContent()
        ' This placeholder stays until DisplayEmptyListMessage replaces it, which happens only
        ' when a refresh ends with no rows.
        tblVideoInfo.NoItemsText = "Searching for recently uploaded videos..."
        RefreshRecordListInThread(New UserWorkItemState())
    End Sub

    Protected Overrides Sub RegisterReceiver()
        MyBase.RegisterReceiver()
        Dim switcher = Me.GetServiceInType(Of IOptionPanelSwither)
        If switcher IsNot Nothing Then
            AddHandler switcher.SelectionChanged, AddressOf OptionPanelSwitcher_SelectionChanged
        End If
    End Sub

    Protected Overrides Sub UnregisterReceiver()
        Dim switcher = Me.GetServiceInType(Of IOptionPanelSwither)
        If switcher IsNot Nothing Then
            RemoveHandler switcher.SelectionChanged, AddressOf OptionPanelSwitcher_SelectionChanged
        End If
        MyBase.UnregisterReceiver()
    End Sub

    ''' <summary>
    ''' Returns Nothing for states without a DirectLink or when no row can be created for the ID.
    ''' Only linked records with rows reach the base update.
    ''' </summary>
    Protected Overrides Function UpdateRecordStateInfo( _
        ByVal state As Components.IPC.ServiceIPC.RecordState, _
        ByVal dataCollection As CvLibraryDataCollection) As ProcessStateInfoRow
        If String.IsNullOrEmpty(state.DirectLink) Then
            Return Nothing
        End If
        Dim rowInfo = CreateRecordRowIfNotExists(state.ID, dataCollection)
        If rowInfo Is Nothing Then
            Return Nothing
        End If
        Return MyBase.UpdateRecordStateInfo(state, dataCollection)
    End Function

    Private Sub DisplayLinkStates(ByVal linkStateList As List(Of Components.IPC.ServiceIPC.RecordState), ByVal dataCollection As CvLibraryDataCollection)
        Try
            ' Every state's Message is overwritten with "Uploaded" before its row is updated. An
            ' exception stops the loop, so the remaining states are left unshown, and it is logged
            ' rather than raised.
            For Each state In linkStateList
                state.Message = "Uploaded"
                UpdateRecordStateInfo(state, dataCollection)
            Next
        Catch tae As ThreadAbortException
            Throw tae
        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{11DC3D58-3F28-493D-9078-383F93B15781}")
        End Try
    End Sub

    Private Sub tblVideoInfo_CellDoubleClick(ByVal sender As Object, ByVal e As CellMouseEventArgs)
        Dim row = CType(e.Cell.Row, ProcessStateInfoRow)
        Try
            Me.Cursor = Cursors.AppStarting
            ' Process.Start hands the link to the shell's default handler. Any failure is ignored,
            ' and the cursor is restored in Finally either way.
            If Not String.IsNullOrEmpty(row.HomeDirectLink) Then
                Process.Start(row.HomeDirectLink)
            End If
        Catch ex As Exception
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub RefreshRecordList(ByVal workState As UserWorkItemState)
        Try
            ' InvokeRequired is true on pool threads, so refreshes started from
            ' RefreshRecordListInThread wait 200 ms before checking whether they are stale.
            If tblVideoInfo.InvokeRequired Then
                Threading.Thread.Sleep(200)
            End If
        Catch
        End Try
        ' For example, a request with ID 3 does nothing once CurrentId is 4.
        If workState.ID >= UserWorkItemState.CurrentId Then
            'do not do unnecessary work
            Dim lockGot = Threading.Interlocked.CompareExchange(tableUpdateLock, 1, 0) = 0
            If lockGot Then
                Dim datasource As CvLibraryDataSource = Nothing
                Try
                    datasource = CvLibraryData.CreateDataSource()
                    datasource.LoadRecordBriefContent()
                    Dim dataCollection = CvLibraryData.GetLibraryDataCollection(datasource)
                    ' Update record infos
                    Dim reader = New RecordStateReader
                    ' Keeps only states with a non-empty Message and DirectLink, sorted by
                    ' ascending UpdateTime. The final Select returns each state unchanged.
                    Dim stateList = reader.GetStatesFromXml().Where( _
                        Function(state)
                            Return Not String.IsNullOrEmpty(state.Message) AndAlso Not String.IsNullOrEmpty(state.DirectLink)
                        End Function).OrderBy(Function(state) state.UpdateTime).Select(Function(state) state)
                    DisplayRecordList(stateList.ToList(), dataCollection)
                Catch tae As ThreadAbortException
                    Throw tae
                Catch ex As Exception
                    Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{6B0F2A4E-8C1D-4E57-9A3B-2D7C5E1F8A94}")
                    ' The searching text would otherwise stay for good.
                    DisplayEmptyListMessage()
                Finally
                    If datasource IsNot Nothing Then
                        datasource.Dispose()
                    End If
                    ' The lock is released only after DisplayRecordList returns. Because that call
                    ' uses a synchronous Invoke, the flag stays set until the UI has finished
                    ' rebuilding.
                    If lockGot Then
                        Threading.Interlocked.Exchange(tableUpdateLock, 0)
                    End If
                End Try
            End If
        End If
    End Sub

    Private Sub RefreshRecordListInThread(ByVal workState As UserWorkItemState)
        ' The staleness check is repeated in RefreshRecordList, so a request that becomes stale
        ' while waiting in the pool is also skipped.
        If workState.ID >= UserWorkItemState.CurrentId Then
            Threading.ThreadPool.QueueUserWorkItem( _
                Sub(state As Object)
                    Me.RefreshRecordList(CType(state, UserWorkItemState))
                End Sub, workState)
        End If
    End Sub

    Private Sub DisplayRecordList( _
        ByVal linkStateList As List(Of Components.IPC.ServiceIPC.RecordState), _
        ByVal dataCollection As CvLibraryDataCollection)
        ' Invoke blocks the calling thread until this method has run on the UI thread, then the
        ' worker exits here.
        If tblVideoInfo.InvokeRequired Then
            tblVideoInfo.Invoke(New Action(Of List(Of Components.IPC.ServiceIPC.RecordState), CvLibraryDataCollection)(AddressOf DisplayRecordList), _
                linkStateList, dataCollection)
            Exit Sub
        End If
        Try
            ' The table is disabled while both row stores are cleared and rebuilt. Rows for all
            ' IDs are inserted before any state is applied, and Finally re-enables it even after
            ' an error.
            tblVideoInfo.Enabled = False
            recordStateRowList.Clear()
            tblMdlVideoInfo.Rows.Clear()
            Dim idList = linkStateList.Select(Function(s) s.ID).ToList()
            InsertRecordRowIfNotExists(idList, dataCollection)
            DisplayLinkStates(linkStateList, dataCollection)
            ' Called after the rows are filled, so the empty text appears only if no state
            ' produced a row.
            DisplayEmptyListMessage()
        Catch tae As ThreadAbortException
            Throw tae
        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{A3E9C7D1-5B24-4F86-B0E2-7C1D9F3A6E58}")
            DisplayEmptyListMessage()
        Finally
            tblVideoInfo.Enabled = True
        End Try
    End Sub

    Private Sub DisplayEmptyListMessage()
        Try
            If tblVideoInfo.InvokeRequired Then
                tblVideoInfo.Invoke(New Action(AddressOf DisplayEmptyListMessage))
                Exit Sub
            End If
            ' Keeps the searching text whenever rows exist, so the empty message never sits over
            ' real content.
            If tblMdlVideoInfo.Rows.Count > 0 Then Exit Sub
            tblVideoInfo.NoItemsText = "There are no videos recently uploaded."
        Catch tae As ThreadAbortException
            Throw tae
        Catch ex As Exception
        End Try
    End Sub

    Private Sub OptionPanelSwitcher_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim switcher = Me.GetServiceInType(Of IOptionPanelSwither)
        ' SelectedOption is treated as bit flags. Any selection that includes the Summary bit
        ' triggers a fresh background refresh.
        If switcher IsNot Nothing AndAlso (switcher.SelectedOption And PanelSelectionOptions.Summary) > 0 Then
            RefreshRecordListInThread(New UserWorkItemState())
        End If
    End Sub
End Class
