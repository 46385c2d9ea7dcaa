' Shows library sync counts (all records, uploaded, queued, and queued-but-incompatible) and opens
' the account management portal in a browser, either with a login token or at a plain URL.
' RegisterReceiver subscribes to record-state, queue, panel-selection and database-change events,
' and UnregisterReceiver detaches the same handlers. Each of those events ends in
' RefreshLibraryStatusInCurrentPanel, which recounts only while the Summary option is selected.
' The shared refreshingLibrary flag is claimed with Interlocked, so only one recount runs at a
' time. The database-change handler also reads the flag to skip events that arrive mid-recount.
Imports ElvaRiaPackageUtil
Imports ElvaRia.Upload.Components
Imports ElvaRia.Upload.Forms
Imports ElvaRia.Upload.Manager.ServiceIPC
Imports ElvaRia.Tracking
Imports ElvaRia.Upload.Manager.ElvaRiaOnline
Imports ElvaRia.CvControls
Imports ElvaRia.Data.Local

Friend Class ElvaRiaOnlineLoginPanel
    Implements IVideoSyncSummaryDisplayer

    Private Const REFRESH_STATUS_LOCK_TIMEOUT As Integer = 5000

    ''' <summary>
    ''' 0 means idle and 1 means a recount is running. It is an Integer so
    ''' Interlocked.CompareExchange and Exchange can swap it atomically.
    ''' CvLibraryDatabaseChangeMonitor_DataChanged also reads it.
    ''' </summary>
    Private refreshingLibrary As Integer
    ''' <summary>
    ''' The reference is taken once in the constructor, and LoadContent reads OnlineServiceInstalled
    ''' from it.
    ''' </summary>
    Private libInfo As ILibraryInfo

    ''' <summary>
    ''' Like the other count properties, the getter always returns 0. Only the setter matters: it
    ''' writes the number into its label.
    ''' </summary>
    Public Property NumberOfVideosInLibrary As Integer Implements IVideoSyncSummaryDisplayer.NumberOfVideosInLibrary
        Get
            Return 0
        End Get
        Set(ByVal value As Integer)
            CvUiUtil.UpdateControlText(lblTotalVideos, value.ToString)
        End Set
    End Property

    Public Property NumberOfVideosQueued As Integer Implements IVideoSyncSummaryDisplayer.NumberOfVideosQueued
        Get
            Return 0
        End Get
        Set(ByVal value As Integer)
            CvUiUtil.UpdateControlText(lblTotalVideosSyncQueued, value.ToString)
        End Set
    End Property

    Public Property NumberOfVideosQueuedNotCompatibleForUpload As Integer Implements IVideoSyncSummaryDisplayer.NumberOfVideosQueuedNotCompatibleForUpload
        Get
            Return 0
        End Get
        Set(ByVal value As Integer)
            ' Zero or a negative value clears the link text and hides the link. A positive value
            ' picks singular or plural wording: 1 gives "(1 video is not compatible for upload)",
            ' and 3 gives "(3 videos are not compatible for upload)".
            If value > 0 Then
                Dim n As Integer = value
                Dim Message As String = Nothing
                If value = 1 Then
                    Message = String.Format("({0} video is not compatible for upload)", n)
                Else
                    Message = String.Format("({0} videos are not compatible for upload)", n)
                End If

                CvUiUtil.UpdateControlText(lnkQueuedNotCompatible, Message)
                CvUiUtil.UpdateControlVisibleStatus(lnkQueuedNotCompatible, True)
            Else
                CvUiUtil.UpdateControlText(Me.lnkQueuedNotCompatible, String.Empty)
                CvUiUtil.UpdateControlVisibleStatus(lnkQueuedNotCompatible, False)
            End If
        End Set
    End Property

    Public Property NumberOfVideosSync As Integer Implements IVideoSyncSummaryDisplayer.NumberOfVideosSync
        Get
            Return 0
        End Get
        Set(ByVal value As Integer)
            CvUiUtil.UpdateControlText(lblTotalVideosSync, value.ToString)
        End Set
    End Property

    Public Sub New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        refreshingLibrary = 0

        'Initialize fields with in this class
        refreshingLibrary = 0
        ' Read from CvState once at construction, so LoadContent uses this captured object.
        libInfo = CvState.LibraryInfo

        btnLogin.InitializeImageList(My.Resources.GeneralButtonImages.manage_accounts_button, 38)
        btnLogin.KeepActivatedState = False

        lblTotalVideosTitle.ForeColor = UiCss.TitleFontColor
        lblTotalVideos.ForeColor = UiCss.NormalTextFontColor

        lblTotoalVideosSyncTitle.ForeColor = UiCss.TitleFontColor
        lblTotalVideosSync.ForeColor = UiCss.NormalTextFontColor

        lblTotoalVideosSyncQueuedTitle.ForeColor = UiCss.TitleFontColor
        lblTotalVideosSyncQueued.ForeColor = UiCss.NormalTextFontColor

        lblLoginDescription.ForeColor = UiCss.NormalTextFontColor
    End Sub


    Public Overrides Sub LoadContent()
        MyBase.LoadContent()

        ' The credential check, and its possible warning box, happens only when the online service
        ' is installed.
        If libInfo.OnlineServiceInstalled Then
            ShowOnlineLoginStatus()
        End If
    End Sub

    Private Sub ElvaRiaOnlineLoginPanel_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub ElvaRiaOnlineLoginPanel_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed

    End Sub

    Private Sub lnkQueuedNotCompatible_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkQueuedNotCompatible.LinkClicked
        Dim RootForm As IRootForm

        ' If no root form service or no matching child form is found, the click does nothing. The
        ' child form is looked up by this panel's type name.
        RootForm = GetServiceInType(Of IRootForm)()
        If RootForm IsNot Nothing Then
            Dim QueuedNotCompatibleForm As QueuedNotCompatibleRecordDetailsForm

            QueuedNotCompatibleForm = RootForm.GetChildForm(Of QueuedNotCompatibleRecordDetailsForm)(Me.GetType.Name)
            If QueuedNotCompatibleForm IsNot Nothing Then
                RootForm.ShowChildForm(QueuedNotCompatibleForm, False)
            End If
        End If
    End Sub

    Private Sub btnLogin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLogin.Click
        ' Declared outside the Try so the Catch message can name the site. It is still Nothing if
        ' the failure happens before a URL is read.
        Dim LoginUrl As String = Nothing

        Try
            Cursor = Cursors.AppStarting

            ' With auto-login, the stored account logs in through the online service, using the
            ' account's proxy when one is set, and the portal opens with the returned token.
            ' Otherwise the manager URL opens without a token.
            If UiCss.EnableAutoLogin Then
                Dim Account As CvHomeUser
                Dim Login As LoginResult

                LoginUrl = My.Settings.RemoteLoginUrl

                Account = CvAccountData.OnlineAccount
                Using OnlineService As New ElvaRiaOnlineService
                    If Account.Proxy IsNot Nothing Then
                        OnlineService.Proxy = Account.Proxy
                    End If

                    Login = OnlineService.Login(Account.UserName, Account.Password)

                    ' An unsuccessful login opens nothing and shows no message. Only exceptions
                    ' reach the error box below.
                    If Login.Success Then
                        ' The token is appended as a query string, giving
                        ' "<RemoteLoginUrl>?token=<token>".
                        System.Diagnostics.Process.Start(String.Format("{0}?token={1}", LoginUrl, Login.Token))
                    End If
                End Using
            Else
                LoginUrl = My.Settings.ManagerLoginUrl
                System.Diagnostics.Process.Start(LoginUrl)
            End If
        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{A82EE0B1-F786-4AD5-A58D-28DADBEA35B2}")
            Dim Message As String
            ' {1} is vbCrLf used twice in a row, so the site and error lines are each set off by a
            ' blank line.
            Message = String.Format("{0} was not able to launch the account management portal. Please log in manually.{1}{1}Site: {2}{1}{1}Error: {3}", _
                                    UiCss.MainTitle, vbCrLf, LoginUrl, ex.Message)
            ShowSimpleErrorMessage(Message)
        Finally
            ' The busy cursor is reset on every path, including after the error box has been
            ' shown.
            Cursor = Cursors.Default
        End Try
    End Sub


    Private Sub ShowOnlineLoginStatus()
        Try
            ' The warning appears when there is no online account or when its user name or
            ' password is empty. Otherwise the method shows nothing.
            If CvAccountData.OnlineAccount Is Nothing OrElse String.IsNullOrEmpty(CvAccountData.OnlineAccount.UserName) OrElse _
                        String.IsNullOrEmpty(CvAccountData.OnlineAccount.Password) Then
                MessageBox.Show("Synchronization to ElvaRia Online is unable if ElvaRia Library Server is not registered. Please go to Help->Activation Wizard to activate the software.", UiCss.MainTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{AB8245AA-AA7E-4D81-944F-80F0308F57A7}")
        End Try
    End Sub

    ''' <summary>
    ''' Each handler added here has a matching RemoveHandler in UnregisterReceiver. A handler is
    ''' skipped when its service is not found, except for the database monitor.
    ''' </summary>
    Protected Overrides Sub RegisterReceiver()
        MyBase.RegisterReceiver()

        Dim Receiver As RecordStateReceiver
        Receiver = GetServiceInType(Of RecordStateReceiver)()
        If Receiver IsNot Nothing Then
            AddHandler Receiver.RecordnfoReceived, AddressOf Receiver_OnRecordStateReceived
        End If

        Dim QueueReceiver As ProcessingQueueStateReceiver
        QueueReceiver = GetServiceInType(Of ProcessingQueueStateReceiver)()
        If QueueReceiver IsNot Nothing Then
            AddHandler QueueReceiver.QueueInfoReceived, AddressOf QueueInfoReceiver_QueueInfoReceived
        End If

        Dim OptionSwither As IOptionPanelSwither
        OptionSwither = GetServiceInType(Of IOptionPanelSwither)()
        If OptionSwither IsNot Nothing Then
            AddHandler OptionSwither.SelectionChanged, AddressOf OptionPanelSwitcher_SelectionChanged
        End If

        Dim DbMonitor As CvLibraryDatabaseChangeMonitor
        DbMonitor = GetServiceInType(Of CvLibraryDatabaseChangeMonitor)()
        AddHandler DbMonitor.DataChanged, AddressOf CvLibraryDatabaseChangeMonitor_DataChanged
    End Sub

    ''' <summary>
    ''' Detaches in the reverse order of RegisterReceiver before calling the base. The same
    ''' AddressOf targets must be used, or the handlers stay attached.
    ''' </summary>
    Protected Overrides Sub UnregisterReceiver()
        Dim DbMonitor As CvLibraryDatabaseChangeMonitor
        DbMonitor = GetServiceInType(Of CvLibraryDatabaseChangeMonitor)()
        RemoveHandler DbMonitor.DataChanged, AddressOf CvLibraryDatabaseChangeMonitor_DataChanged

        Dim OptionSwither As IOptionPanelSwither
        OptionSwither = GetServiceInType(Of IOptionPanelSwither)()
        If OptionSwither IsNot Nothing Then
            RemoveHandler OptionSwither.SelectionChanged, AddressOf OptionPanelSwitcher_SelectionChanged
        End If


        Dim QueueReceiver As ProcessingQueueStateReceiver
        QueueReceiver = GetServiceInType(Of ProcessingQueueStateReceiver)()
        If QueueReceiver IsNot Nothing Then
            RemoveHandler QueueReceiver.QueueInfoReceived, AddressOf QueueInfoReceiver_QueueInfoReceived
        End If

        Dim Receiver As RecordStateReceiver
        Receiver = GetServiceInType(Of RecordStateReceiver)()
        If Receiver IsNot Nothing Then
            RemoveHandler Receiver.RecordnfoReceived, AddressOf Receiver_OnRecordStateReceived
        End If


        MyBase.UnregisterReceiver()
    End Sub

    Protected Overrides Sub AccountInfoQuerier_Finished(ByVal sender As Object, ByVal e As System.EventArgs)
        MyBase.AccountInfoQuerier_Finished(sender, e)
    End Sub

    Private Sub Receiver_OnRecordStateReceived(ByVal sender As Object, ByVal e As RecordStateReceivedEventArgs)
        ' A recount starts only for a record with a positive ID and a non-empty DirectLink. Other
        ' record updates are ignored.
        If e.RecordState IsNot Nothing AndAlso e.RecordState.ID > 0 AndAlso Not String.IsNullOrEmpty(e.RecordState.DirectLink) Then
            StartSummaryQuery()
        End If
    End Sub

    Private Sub QueueInfoReceiver_QueueInfoReceived(ByVal sender As Object, ByVal e As ProcessingQueueStateReceivedEventArgs)
        ' Every queue message leads to a recount, subject to the panel check.
        StartSummaryQuery()
    End Sub

    Private Sub RefreshLibraryStatus()
        Dim AcquireLock As Boolean

        ' CompareExchange stores 1 only if the flag is 0 and returns the old value. A call that
        ' arrives while another recount is running is dropped, not queued.
        AcquireLock = System.Threading.Interlocked.CompareExchange(refreshingLibrary, 1, 0) = 0
        If AcquireLock Then
            Dim DataSource As CvLibraryDataSource = Nothing

            Try
                DataSource = CvLibraryData.CreateDataSource()
                DataSource.LoadRecordBriefContent()
                Dim LibData As CvLibraryDataCollection
                LibData = CvLibraryData.GetLibraryDataCollection(DataSource)
                ' This total counts every record in the library, whether or not it is
                ' synchronized.
                NumberOfVideosInLibrary = LibData.RecordList.Count
                Dim NumOfQueued As Integer
                Dim NumOfQueuedNotCompatible As Integer
                Dim QueuedRecords As IEnumerable(Of CvdbRecordWithChapter)

                Dim TempQueued As List(Of CvdbRecordWithChapter)
                ' Materialized once so the three counts below filter the same synchronized set.
                ' Example with 10 synchronized records, 4 uploaded and 6 not uploaded, 2 of those
                ' 6 with CompressError: incompatible = 2, queued = 6 - 2 = 4, synced = 4.
                TempQueued = (From record In LibData.RecordList.Values.Where(Function(ByVal record As CvdbRecordWithChapter) record.Synchronized) Select record).ToList

                QueuedRecords = (From record As CvdbRecordWithChapter In TempQueued Where record.Uploaded = False AndAlso record.CompressError = True Select record)
                NumOfQueuedNotCompatible = QueuedRecords.Select(Function(ByVal record As CvdbRecordWithChapter) record).Count
                NumberOfVideosQueuedNotCompatibleForUpload = NumOfQueuedNotCompatible

                QueuedRecords = (From record As CvdbRecordWithChapter In TempQueued Where record.Uploaded = False Select record)
                NumOfQueued = QueuedRecords.Select(Function(ByVal record As CvdbRecordWithChapter) record).Count
                ' Incompatible records are subtracted here, so the queued label and the
                ' incompatible link never count the same record twice.
                NumberOfVideosQueued = NumOfQueued - NumOfQueuedNotCompatible

                Dim UploadedCount As Integer
                Dim UploadedRecords As IEnumerable(Of CvdbRecordWithChapter)
                UploadedRecords = (From record As CvdbRecordWithChapter In TempQueued Where record.Uploaded = True Select record)
                UploadedCount = UploadedRecords.Select(Function(ByVal record As CvdbRecordWithChapter) record).Count
                NumberOfVideosSync = UploadedCount
            Catch ex As Threading.ThreadAbortException
                Throw ex
            Catch ex As Exception
                Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{01B5A37A-701B-4B98-9707-6505482824B7}")
            Finally
                ' The data source is disposed whether the counts succeeded or failed.
                If DataSource IsNot Nothing Then
                    DataSource.Dispose()
                End If

                ' The flag returns to 0 even after an exception, so one failed recount does not
                ' block all later ones.
                If AcquireLock Then
                    System.Threading.Interlocked.Exchange(Me.refreshingLibrary, 0)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only routes to the panel-gated refresh. The recount runs on whichever thread raised the
    ''' triggering event.
    ''' </summary>
    Private Sub StartSummaryQuery()
        RefreshLibraryStatusInCurrentPanel()
    End Sub

    ''' <summary>
    ''' Puts the same "Querying..." placeholder into all three count labels. The incompatible link
    ''' is left unchanged.
    ''' </summary>
    Private Sub ctrlVideoSyncSummary_ProcedureStarted(ByVal sender As Object, ByVal e As System.EventArgs)

        CvUiUtil.UpdateControlText(Me.lblTotalVideos, "Querying...")
        CvUiUtil.UpdateControlText(Me.lblTotalVideosSync, "Querying...")
        CvUiUtil.UpdateControlText(Me.lblTotalVideosSyncQueued, "Querying...")

    End Sub

    Private Sub ctrlVideoSyncSummary_ProcedureAborted(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim CvEvent As ElvaRiaPackageUtil.CvEventArgs
        Dim ErrorMessage As String = Nothing

        CvEvent = e
        ' Only a real failure shows "(n/a)". A thread abort, a cancellation or a missing exception
        ' leaves the labels as they were.
        If CvEvent.Exception IsNot Nothing AndAlso Not TypeOf (CvEvent.Exception) Is Threading.ThreadAbortException AndAlso Not TypeOf (CvEvent.Exception) Is OperationCanceledException Then
            ErrorMessage = "(n/a)"
        End If

        If Not String.IsNullOrEmpty(ErrorMessage) Then
            CvUiUtil.UpdateControlText(lblTotalVideos, ErrorMessage)
            CvUiUtil.UpdateControlText(lblTotalVideosSync, ErrorMessage)
            CvUiUtil.UpdateControlText(lblTotalVideosSyncQueued, ErrorMessage)
        End If
    End Sub

    Private Sub ctrlVideoSyncSummary_ProcedureFinished(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub


    Private Sub RefreshLibraryStatusInCurrentPanel()
        Dim OptionSwitch As IOptionPanelSwither

        OptionSwitch = GetServiceInType(Of IOptionPanelSwither)()
        ' Without a panel switcher service nothing is recounted. SelectedOption is tested as a bit
        ' set, so the Summary bit only needs to be among the selected bits.
        If OptionSwitch IsNot Nothing Then
            ' Query data only the current panel is panel of video synchronization
            If (OptionSwitch.SelectedOption And PanelSelectionOptions.Summary) > 0 Then

                RefreshLibraryStatus()

            End If
        End If
    End Sub

    Private Sub OptionPanelSwitcher_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        RefreshLibraryStatusInCurrentPanel()
    End Sub

    Private Sub CvLibraryDatabaseChangeMonitor_DataChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' This is a plain read, not an interlocked one. It only skips events while a recount is
        ' visibly running, and RefreshLibraryStatus still claims the flag itself.
        If refreshingLibrary = 0 Then
            ' Sender = Me means the event is triggered by itself and should be ignored.
            If sender IsNot Nothing AndAlso Not sender Is Me Then
                ' A Nothing sender is also ignored, so only changes raised by some other object
                ' trigger a recount.
                RefreshLibraryStatusInCurrentPanel()
            End If
        End If
    End Sub

End Class
