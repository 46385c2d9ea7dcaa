' Runs the main window of the upload manager. The constructor builds a service container, an
' option switcher and one content panel per tab page. Load then fills the panels, selects the
' Summary page, starts the initial service calls and starts watching the library database. The
' form subscribes to the account-info querier and controller, and tags each request it starts with
' itself so it only reacts to its own. When an account query finishes, the cache settings are
' aligned with the default cache server, which can start a controller update. Closing unloads the
' panels before the services are disposed.
Imports ElvaRia.Data.Local
Imports ElvaRia.CvControls
Imports ElvaRia.Upload.Manager.Controller
Imports Cts = System.Threading.CancellationTokenSource
Imports System.Net


''' <summary>
''' Acts as both the service provider and the root form for its children. Services wraps the service
''' host, so anything registered in the host, including this form as IRootForm, can be resolved
''' through Services.
''' </summary>
Public Class SyncManagerForm
    Implements IWithServices
    Implements IRootForm

#Region "Services Management"
    ''' <remarks>
    ''' As long as WithEvent modifier can be added to a property with the Implements modifier, 
    ''' the public property of the interface type need to raise events (to buble events from implementation type)
    ''' can only be defined explicitly as a implementation of interface member (special syntax). 
    ''' So we only let this container do the dispose work.
    ''' </remarks>
    Public Property Services As System.IServiceProvider Implements IWithServices.Services


    ''' <summary>
    ''' Returns the default of T, which is Nothing for reference types, when Services is unset or
    ''' the type is not registered. Most callers check for Nothing, but Load and QueryRunning use
    ''' the result directly.
    ''' </summary>
    Public Function GetServiceInType(Of T)() As T Implements IWithServices.GetServiceInType
        Dim result As T = Nothing
        If (Me.Services IsNot Nothing) Then
            result = CType(Me.Services.GetService(GetType(T)), T)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Forwards to the wrapped container, and guards against a missing container or a null type.
    ''' </summary>
    Public Function GetService(serviceType As Type) As Object Implements System.IServiceProvider.GetService
        If (Me.Services Is Nothing OrElse serviceType Is Nothing) Then
            Return Nothing
        End If
        Return Me.Services.GetService(serviceType)
    End Function

    ''' <summary>
    ''' For the simplest popup form handling, e.g. propery dialog.
    ''' </summary>
    ''' <typeparam name="T">Type of Form</typeparam>
    ''' <returns>
    ''' Create if does not exists, or find existing instanace
    ''' derived from providing type. 
    ''' </returns>
    ''' <remarks>
    ''' This is a easy way for many usage cases.
    ''' </remarks>
    Public Function GetChildForm(Of T As {New, Form})(data As Object) As T Implements IRootForm.GetChildForm
        ' An owned form of type T matches when data or the form's Tag is Nothing; otherwise
        ' Tag.Equals(data) must hold. The first match wins. For example, with owned forms tagged 1
        ' and 2 and data 2, the first form is skipped and the second is returned.
        Dim result As T = Nothing

        '' Search in owned forms.
        For Each frm As Form In Me.OwnedForms
            Try
                If (TypeOf frm Is T) Then
                    If (data IsNot Nothing AndAlso frm.Tag IsNot Nothing) Then
                        If (frm.Tag.Equals(data)) Then
                            result = CType(frm, T)
                        End If
                    Else
                        result = CType(frm, T)
                    End If
                    If (result IsNot Nothing) Then
                        Exit For
                    End If
                End If
            Catch ex As Threading.ThreadAbortException
                ' Thread aborts are rethrown so that only the other exceptions raised during the
                ' search are ignored.
                Throw ex
            Catch ex As Exception
                '' Ignore any other cross-threading exception
                '' that happens while searching in the owned 
                '' forms list.             
            End Try
        Next

        If (result Is Nothing) Then
            ' A new form keeps data in Tag, so the next call with the same data finds this
            ' instance again.
            result = New T With {.Tag = data, .StartPosition = FormStartPosition.CenterParent}
            If (TypeOf result Is IWithServices) Then
                ' A child that takes services gets its own container whose parent is this form's
                ' Services, so it can resolve every parent service.
                CType(result, IWithServices).Services = New System.ComponentModel.Design.ServiceContainer(Me.Services)
            End If
            ' Registering the form as owned is what lets the search loop above find it later.
            Me.AddOwnedForm(result)
        End If

        Return result
    End Function
    Public Function ShowChildForm(childForm As Form, showAsDialog As Boolean) As DialogResult Implements IRootForm.ShowChildForm
        ' A form that is already open is restored, re-centred and activated, and the method
        ' returns None.
        If (childForm.Visible) Then
            childForm.WindowState = FormWindowState.Normal
            CenterControl(Me, childForm)
            childForm.Activate()
        ElseIf (showAsDialog) Then
            ' Only the modal path returns a real dialog result; the other paths return None.
            Return childForm.ShowDialog(Me)
        Else
            childForm.Show()
            ' The location is set after Show, so the form opens first and is then placed at the
            ' computed centre.
            CenterControl(Me, childForm)
        End If
        Return DialogResult.None
    End Function
    Public Sub Minimize() Implements IRootForm.Minimize
        CvUiUtil.UpdateWindowState(Me, FormWindowState.Minimized)
    End Sub
    Private Sub CenterControl(lpCtrlParent As Control, lpCtrlChild As Control)
        If (lpCtrlParent IsNot Nothing) Then
            ' The offset is half the size difference added to this form's position. For example,
            ' Left 100, parent width 801 and child width 400 give 100 + 200.5, which CType rounds
            ' half to even to 300. A child wider than the parent gets a negative offset.
            Dim newLeft As Integer = CType(Me.Left + (lpCtrlParent.Width - lpCtrlChild.Width) / 2, Integer)
            Dim newTop As Integer = CType(Me.Top + (lpCtrlParent.Height - lpCtrlChild.Height) / 2, Integer)
            lpCtrlChild.Location = New Point(newLeft, newTop)
        End If
    End Sub
#End Region

#Region "Form Life Cycle"

    Sub New()
        '' This call is required by the Windows Form Designer.
        Me.InitializeComponent()
        ' libInfo must be read before InitializeControls, because InitializeContentPanels uses it
        ' to choose the scheduling panel.
        Me.libInfo = CvState.LibraryInfo
        ''Add any initialization after the InitializeComponent() call.
        Me.InitializeServices()

        ' Services must exist before the controls are built. The switcher is added to the service
        ' host, and each panel receives Me.Services when it is created.
        Me.InitializeControls()

        SetBaseForm(Me)
    End Sub


    Private Sub SyncManagerForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try

            '' Load the content when running application.            
            If Not Me.DesignMode Then
                ' Panels load in the order they were added: Summary, Scheduling, then
                ' ConversionQueue.
                For Each ctrl In contentPanelList
                    ctrl.Value.LoadContent()
                Next
            End If

            '' Set the default selection after content loads
            '' the change event fires to inform the container 
            '' about the changing of the content_Loaded event.
            Me.GetServiceInType(Of IOptionPanelSwither)().SelectedOption = PanelSelectionOptions.Summary

            If Not Me.DesignMode Then
                ' Clears the stop flag that FormClosing sets, so retry loops can run again in this
                ' session.
                ElvaRia.Tracking.TrackingServices.Stopping = False
                Me.StartServiceInitialCall()
            End If
        Catch ex As Exception
            ' A failure is logged and reported, but the Finally block still starts database
            ' monitoring.
            ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{13216C28-0370-4C25-BBCC-A962410634B6}")
            MessageBox.Show(Me, String.Format("Error occurred while loading library content. Please restart {0}.{1}{1}Details: {2}", UiCss.MainTitle, vbCrLf, ex.Message), UiCss.MainTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Monitor errors are swallowed. This includes a missing monitor service, where the
            ' Nothing result fails when it is used.
            Try
                Dim monitor = Me.GetServiceInType(Of CvLibraryDatabaseChangeMonitor)()
                monitor.RaiseDataChangedEvent = True
                monitor.StartMonitoringDatabaseFile()
            Catch ex As Exception
                ' Nothing yet.
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' The stop flag is raised first so that any retry loop can exit while the panels unload.
    ''' </summary>
    Private Sub SyncManagerForm_FormClosing(sender As Object, e As EventArgs) Handles Me.FormClosing
        '' Important, set the retry loop (if any) to exit, will be reset in the next startup.
        Tracking.TrackingServices.Stopping = True

        '' Unload the content now, all controller still running
        If Not Me.DesignMode Then
            ' Panels unload before DisposeServices, while the controllers they use are still
            ' available.
            For Each ctrl In contentPanelList
                ctrl.Value.UnloadContent()
            Next
        End If

        '' Dispose the services
        Me.DisposeServices()
        Tracking.TrackingServices.UnregisterAll()
    End Sub
    Private Sub SyncManagerForm_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' The host is disposed once, and the field is cleared so a second Disposed event does
        ' nothing.
        If (Me.serviceHost IsNot Nothing) Then
            Me.serviceHost.Dispose()
        End If
        Me.serviceHost = Nothing
    End Sub
#End Region

#Region "Synchronization Info Control Management"
    ''' <summary>
    ''' Holds the process-wide default proxy that was replaced. It is set only when the account has
    ''' its own proxy.
    ''' </summary>
    Private originalProxy As System.Net.IWebProxy

    ''' <summary>
    ''' Both dictionaries are keyed by option and filled together in
    ''' CreateContentTabPageIfNotExists.
    ''' </summary>
    Private contentPanelList As New Dictionary(Of PanelSelectionOptions, ContentPanel)
    Private optionTabPageList As New Dictionary(Of PanelSelectionOptions, TabPage)
    Private serviceHost As New CvServiceProvider
    ''' <summary>
    ''' Starts as Unselected, so the first real selection always differs and switches the page.
    ''' </summary>
    Private currentSelectedOption As PanelSelectionOptions = PanelSelectionOptions.Unselected
    Private libInfo As ILibraryInfo

    Private Sub InitializeControls()
        Me.Text = UiCss.MainTitle
        Me.BackColor = UiCss.MainFormBackColor
        Me.picTitle.Image = My.Resources.ManagerBackgroundImages.Online_sync_manager_masthead

        '' Initialize the panel swith, services and style.
        Me.InitializePanelSwitcher(Of ElvaRia.Upload.Manager.SettingSelectionPanelWithImagesLess)()

        '' Initialize the content and services for the sub UC,
        '' but do not populate the content
        '' Content will be populated in the load event.
        Me.InitializeContentPanels()

    End Sub
    Private Sub InitializePanelSwitcher(Of T As {Control, IOptionPanelSwither, New})()
        ' Settings is offered by the switcher, but no page is created for it, so selecting it
        ' leaves the current page shown.
        Dim ctrl = New T() With {.AvailableOptions = PanelSelectionOptions.Summary Or PanelSelectionOptions.Scheduling Or PanelSelectionOptions.Settings Or PanelSelectionOptions.ConversionQueue, .SelectedOption = PanelSelectionOptions.Unselected}
        ' The handler is attached before registration, and the switcher is added to the host so
        ' that Load can reach it through Services.
        AddHandler ctrl.SelectionChanged, AddressOf pnlOptionSelection_SelectionChanged
        Me.serviceHost.AddService(Of IOptionPanelSwither)(ctrl)
        ' 
        ' pnlOptionSelection
        ' 
        ctrl.BackColor = System.Drawing.Color.Transparent
        ctrl.Location = New System.Drawing.Point(37, 81)
        ctrl.Name = "pnlOptionSelection"
        ctrl.Size = New System.Drawing.Size(791, 37)
        ctrl.TabIndex = 0
        ' 
        ' add To controls
        Me.Controls.Add(ctrl)
    End Sub
    Private Sub InitializeContentPanels()
        Me.CreateContentTabPageIfNotExists(Of ElvaRia.Upload.Manager.SummaryPanel)(PanelSelectionOptions.Summary)

        ' The full scheduling panel is used only when the online service is installed; otherwise
        ' the schedule-only variant is used.
        If libInfo.OnlineServiceInstalled Then
            Me.CreateContentTabPageIfNotExists(Of ElvaRia.Upload.Manager.SchedulingPanel)(PanelSelectionOptions.Scheduling)
        Else
            Me.CreateContentTabPageIfNotExists(Of ElvaRia.Upload.Manager.SchedulingPanelWithScheduleOnly)(PanelSelectionOptions.Scheduling)
        End If

        Me.CreateContentTabPageIfNotExists(Of ElvaRia.Upload.Manager.ConversionQueuePanelWithSummary)(PanelSelectionOptions.ConversionQueue)
    End Sub
    ''' <summary>
    ''' Idempotent per option: a repeated option returns the existing page, and no second panel is
    ''' created even if T differs.
    ''' </summary>
    Private Function CreateContentTabPageIfNotExists(Of T As {ContentPanel, New})(ByVal associatedOption As PanelSelectionOptions) As TabPage
        Dim result As TabPage = Nothing
        If (optionTabPageList.ContainsKey(associatedOption)) Then
            result = optionTabPageList(associatedOption)
        Else
            Dim optionName = associatedOption.ToString
            result = New TabPage() With {.BackColor = System.Drawing.Color.Transparent, .Name = "tabPage" & optionName, .Text = optionName}
            Me.pnlContentContainer.Controls.Add(result)
            Me.optionTabPageList.Add(associatedOption, result)
            ' Every panel receives the same container instance as this form.
            Dim pnl = New T() With {.Name = "pnl" & optionName, .Services = Me.Services}
            result.Controls.Add(pnl)
            Me.contentPanelList.Add(associatedOption, pnl)
        End If
        Return result
    End Function
    ''' <summary>
    ''' The host has to be initialized before IRootForm is added and before it is wrapped.
    ''' RegisterReceiver comes last because it resolves its services through Me.Services.
    ''' </summary>
    Private Sub InitializeServices()
        '' The service call is intergrated with view model/s. So it is 
        '' Initialized here to make sure the service host (this base form)
        '' gets loaded.
        serviceHost.InitializeServices()
        Me.serviceHost.AddService(Of IRootForm)(Me)
        Me.Services = New System.ComponentModel.Design.ServiceContainer(Me.serviceHost.Services)

        Me.RegisterReceiver()
    End Sub
    Private Sub DisposeServices()
        ' Handlers are removed while the querier and controller can still be resolved. The form's
        ' own registration is then removed before the host disposes its services.
        Me.UnregisterReceiver()
        If (Me.serviceHost IsNot Nothing) Then
            If (Me.serviceHost.Services IsNot Nothing) Then
                Me.serviceHost.Services.RemoveService(GetType(IRootForm))
            End If
            Me.serviceHost.DisposeServices()
        End If
    End Sub

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        MyBase.OnPaintBackground(e)
    End Sub

    Private Sub pnlOptionSelection_SelectionChanged(sender As Object, e As EventArgs)
        ' Example: a change from Summary to Scheduling selects that tab and records it. Repeating
        ' the current option, or choosing one with no page, changes nothing.
        Dim currSelection = DirectCast(sender, IOptionPanelSwither).SelectedOption
        If (currSelection <> currentSelectedOption) Then
            If (optionTabPageList.ContainsKey(currSelection)) Then
                Dim selectedPage = optionTabPageList(currSelection)
                Me.pnlContentContainer.SelectedTab = selectedPage
                Me.currentSelectedOption = currSelection
            End If
        End If
    End Sub
#End Region

#Region "Web Site Service Query and Command Execution"
    Public Sub StartServiceInitialCall()
        ' The host's initial call runs before the service-info query starts.
        serviceHost.StartServiceInitialCall()
        Me.StartQueryServiceInfo()
    End Sub

    Private ReadOnly Property QueryRunning As Boolean
        Get
            ' This assumes the querier service is registered, because the result is not checked
            ' for Nothing.
            Return GetServiceInType(Of CvOnlineAccountInfoQuerier)().Running
        End Get
    End Property
    Private Sub RegisterReceiver()
        ' A service that is not registered is skipped, so there are no subscriptions for it.
        Dim querier = GetServiceInType(Of CvOnlineAccountInfoQuerier)()
        If (querier IsNot Nothing) Then
            AddHandler querier.ProcedureAborted, AddressOf Me.AccountInfoQuerier_Aborted
            AddHandler querier.ProcedureFinished, AddressOf Me.AccountInfoQuerier_Finished
            AddHandler querier.ProcedureStarted, AddressOf Me.AccountInfoQuerier_Started
        End If

        Dim controller = GetServiceInType(Of CvOnlineAccountInfoController)()
        If (controller IsNot Nothing) Then
            AddHandler controller.ProcedureAborted, AddressOf Me.AccountInfoController_Aborted
            AddHandler controller.ProcedureFinished, AddressOf Me.AccountInfoController_Finished
            AddHandler controller.ProcedureStarted, AddressOf Me.AccountInfoController_Started
        End If
    End Sub
    Private Sub UnregisterReceiver()
        Dim controller = GetServiceInType(Of CvOnlineAccountInfoController)()
        If (controller IsNot Nothing) Then
            RemoveHandler controller.ProcedureAborted, AddressOf Me.AccountInfoController_Aborted
            RemoveHandler controller.ProcedureFinished, AddressOf Me.AccountInfoController_Finished
            RemoveHandler controller.ProcedureStarted, AddressOf Me.AccountInfoController_Started
        End If

        Dim querier = GetServiceInType(Of CvOnlineAccountInfoQuerier)()
        If (querier IsNot Nothing) Then
            RemoveHandler querier.ProcedureAborted, AddressOf Me.AccountInfoQuerier_Aborted
            RemoveHandler querier.ProcedureFinished, AddressOf Me.AccountInfoQuerier_Finished
            RemoveHandler querier.ProcedureStarted, AddressOf Me.AccountInfoQuerier_Started
        End If
    End Sub
#End Region

#Region "Controller Interface and Event Handlers"
    ''' <summary>
    ''' Returns False when the querier is missing or already running. Setting CallingComponent to Me
    ''' lets the event handlers recognise requests from this form.
    ''' </summary>
    Private Function StartQueryAccountInfo() As Boolean
        Dim querier = GetServiceInType(Of CvOnlineAccountInfoQuerier)()
        If (querier IsNot Nothing AndAlso Not querier.Running) Then
            querier.CallingComponent = Me
            querier.Start(Nothing)
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same pattern as StartQueryAccountInfo, applied to the service controller.
    ''' </summary>
    Private Function StartQueryServiceInfo() As Boolean
        Dim querier = GetServiceInType(Of CvServiceController)()
        If (querier IsNot Nothing AndAlso Not querier.Running) Then
            querier.CallingComponent = Me
            querier.Start(Nothing)
            Return True
        End If
        Return False
    End Function


    Private Sub AccountInfoQuerier_Started(sender As Object, e As EventArgs)
    End Sub
    Private Sub AccountInfoQuerier_Aborted(sender As Object, e As EventArgs)
        Dim querier = DirectCast(sender, CvOnlineAccountInfoQuerier)
        ' Aborts are reported both for this form's own requests and for requests with no calling
        ' component.
        If (querier.CallingComponent Is Nothing OrElse querier.CallingComponent Is Me) Then
            ' The event args are expected to carry the exception; the message is shown through the
            ' registered root form.
            Dim se = CType(e, ElvaRiaPackageUtil.CvEventArgs)
            With se.Exception
                Dim MessageToDisplay = String.Format("ElvaRia Online cannot get user account info from the remote server.{0}{0}{1}", vbCrLf, .Message)
                CvUiUtil.ShowMessageEx(Me.GetServiceInType(Of IRootForm)(), MessageToDisplay, "ElvaRia Online", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End With
        End If
    End Sub

    Private Sub AccountInfoQuerier_Finished(sender As Object, e As EventArgs)
        ' The account is read: its cache settings follow the default cache server.
        Me.TryUpdateCacheSettings()
    End Sub

    Private Function StartUpdateAccountInfo() As Boolean
        ' The update both saves the settings and updates the cache links, as the combined flags
        ' request.
        Dim controller = GetServiceInType(Of CvOnlineAccountInfoController)()
        If (controller IsNot Nothing AndAlso Not controller.Running) Then
            controller.CallingComponent = Me
            controller.Start(CvOnlineAccountInfoController.CommandOptions.SaveSettings Or CvOnlineAccountInfoController.CommandOptions.UpdateCacheLinks)
            Return True
        End If
        Return False
    End Function

    Private Sub AccountInfoController_Started(sender As Object, e As EventArgs)
        ' The controller is resolved from the services instead of from sender. The cursor is
        ' changed only for requests this form started, and Finished or Aborted reset it.
        Dim controller = GetServiceInType(Of CvOnlineAccountInfoController)()
        If (controller IsNot Nothing AndAlso controller.CallingComponent Is Me) Then
            CvUiUtil.UpdateControlCursor(Me, Cursors.WaitCursor)
        End If
    End Sub

    Private Sub AccountInfoController_Aborted(sender As Object, e As EventArgs)
        Dim controller = GetServiceInType(Of CvOnlineAccountInfoController)()
        If (controller IsNot Nothing AndAlso controller.CallingComponent Is Me) Then
            Dim se = CType(e, ElvaRiaPackageUtil.CvEventArgs)
            ' Logs the failure, shows it, and then restores the cursor that Started changed.
            ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(se.Exception, Nothing, "{350DCE61-DF4A-4598-BBB8-DD35B3E516F5}")
            CvUiUtil.ShowMessageEx(Me, se.Exception.Message, "ElvaRia Online", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)

            CvUiUtil.UpdateControlCursor(Me, Cursors.Default)
        End If
    End Sub

    Private Sub AccountInfoController_Finished(sender As Object, e As EventArgs)
        Dim controller = GetServiceInType(Of CvOnlineAccountInfoController)()
        If (controller IsNot Nothing AndAlso controller.CallingComponent Is Me) Then
            CvUiUtil.UpdateControlCursor(Me, Cursors.Default)
        End If
    End Sub
#End Region


#Region "Data Change"
    ''' <summary>
    ''' An update is needed when the local cache is off, the account has no cache address, or the
    ''' address differs from the default. For example, an empty address becomes the default and the
    ''' cache is enabled. A matching address with the cache already on leaves everything as is.
    ''' </summary>
    Private Sub TryUpdateCacheSettings()
        Try
            Using cacheInfo = New ElvaRia.Upload.Components.Controller.Configuration.CacheServerInfoManager
                ' Refreshes the default cache server address before it is compared.
                cacheInfo.TryUpdateCacheServerAddress(False)
                Dim shouldUpdate = False
                Dim defaultServer = cacheInfo.GetDefaultCacheServerAddress
                Dim accountServer = CvAccountData.OnlineAccount.CacheServerAddress
                If Not CvAccountData.OnlineAccount.IsLocalCacheEnabled Then
                    shouldUpdate = True
                End If
                If String.IsNullOrEmpty(accountServer) Then
                    shouldUpdate = True
                Else
                    ' In VB a Nothing string equals an empty string here, so an empty default does
                    ' not count as a difference.
                    If defaultServer <> accountServer Then
                        shouldUpdate = True
                    End If
                End If
                If (shouldUpdate) Then
                    CvAccountData.OnlineAccount.CacheServerAddress = defaultServer
                    CvAccountData.OnlineAccount.IsLocalCacheEnabled = True
                    ' If the controller is already running, the start returns False and the new
                    ' values stay only in the account data.
                    StartUpdateAccountInfo()
                End If
            End Using
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            ' Errors are logged and not shown; thread aborts are rethrown above.
            ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{E45B822E-84D1-4F57-8A02-3E608CDE14DD}")
        End Try
    End Sub
#End Region

#Region "Proxy Configuration"

    ''' <summary>
    ''' Initializes the default proxy.
    ''' </summary>
    Private Sub InitializeDefaultProxy()
        ' The current default proxy is saved before it is replaced, and only when the account
        ' defines a proxy.
        If (CvAccountData.OnlineAccount.Proxy IsNot Nothing) Then
            Me.originalProxy = WebRequest.DefaultWebProxy
            WebRequest.DefaultWebProxy = CvAccountData.OnlineAccount.Proxy
        End If
    End Sub

    ''' <summary>
    ''' Restores the default proxy.
    ''' </summary>
    Private Sub RestoreDefaultProxy()
        ' Restores the saved proxy only if InitializeDefaultProxy replaced it; otherwise the
        ' default stays unchanged.
        If (Me.originalProxy IsNot Nothing) Then
            WebRequest.DefaultWebProxy = Me.originalProxy
        End If
    End Sub

#End Region

End Class
