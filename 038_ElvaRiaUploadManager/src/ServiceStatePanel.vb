' Shows a one-line status for the online upload Windows service. LoadContent refreshes CvState. If
' the service is installed, it checks the service and may offer to start it; otherwise it shows a
' not-available note. RegisterReceiver attaches handlers to the service controller's start, abort
' and finish events and to pushed state messages. UnregisterReceiver detaches them in reverse
' order. The handlers share lastMsg so that a real status message is not replaced by generic
' progress text.
Imports ElvaRia.Upload.Manager.ServiceIPC
Imports ElvaRia.Upload.Manager.Controller

Partial Class ServiceStatePanel

    ''' <summary>
    ''' Last message pushed by the state receiver; Nothing means no real status has arrived since
    ''' the last stop.
    ''' </summary>
    Dim lastMsg As String
    Dim libInfo As ILibraryInfo

    Public Sub New()
        InitializeComponent()

        lastMsg = Nothing
        ' LoadContent reads this same object after calling GetCurrentState.
        libInfo = CvState.LibraryInfo

        lblMessage.ForeColor = UiCss.NormalTextFontColor
        ' The label is created either way, but it is shown only when the setting is on.
        lblMessage.Visible = My.Settings.DisplayServiceStatus 'just for demo or special scenario
    End Sub

    Public Overrides Sub LoadContent()
        MyBase.LoadContent()

        CvState.GetCurrentState()
        If libInfo.OnlineServiceInstalled Then
            ShowServiceStatus()
        Else
            DisplayServiceStatus("(ElvaRia Online Upload Service is not available in this machine.)")
        End If
    End Sub

    Private Sub ServiceStatePanel_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
    End Sub

    ''' <summary>
    ''' Storing the message before displaying it tells ProcedureFinished that a genuine status
    ''' already exists.
    ''' </summary>
    Private Sub Receiver_OnServiceStateReceived(ByVal sender As Object, ByVal e As ServiceStateReceivedEventArgs)
        lastMsg = e.ServiceState.Message
        DisplayServiceStatus(e.ServiceState.Message)
    End Sub

    Private Sub ServiceController_ProcedureStarted(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim se = DirectCast(e, CvServiceStatusChangingEventArgs)
        ' Only Running and Stopped targets produce text; any other intended status leaves the
        ' label unchanged.
        If se.IntendedServiveStatus = ServiceProcess.ServiceControllerStatus.Running Then
            DisplayServiceStatus("Starting service...")
        ElseIf se.IntendedServiveStatus = ServiceProcess.ServiceControllerStatus.Stopped Then
            DisplayServiceStatus("Stopping service...")
        End If
    End Sub

    Private Sub ServiceController_ProcedureAborted(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim msg As String = Nothing
        Dim evt As ElvaRiaPackageUtil.CvEventArgs = DirectCast(e, ElvaRiaPackageUtil.CvEventArgs)
        ' Thread aborts and cancellations count as silent aborts; any other exception supplies the
        ' text to show.
        If evt.Exception IsNot Nothing AndAlso TypeOf evt.Exception IsNot System.Threading.ThreadAbortException AndAlso TypeOf evt.Exception IsNot OperationCanceledException Then
            msg = evt.Exception.Message
        End If
        ' An abort without a displayable exception leaves the previous label text in place.
        If Not String.IsNullOrEmpty(msg) Then
            DisplayServiceStatus(msg)
        End If
    End Sub

    Private Sub ServiceController_ProcedureFinished(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim se = DirectCast(e, CvServiceStatusChangedEventArgs)
        ' Clearing lastMsg on stop means the next start shows the waiting text again. On Running,
        ' a message already received is kept rather than overwritten.
        If se.CurrentServiceStatus = ServiceProcess.ServiceControllerStatus.Stopped Then
            DisplayServiceStatus("Service stopped.")
            lastMsg = Nothing
        ElseIf se.CurrentServiceStatus = ServiceProcess.ServiceControllerStatus.Running Then
            If String.IsNullOrEmpty(lastMsg) Then
                DisplayServiceStatus("Service started. Waiting for service status update...")
            End If
        End If
    End Sub

    Private Sub ShowServiceStatus()
        Dim msg As String = String.Empty
        Try
            Using sc As New ServiceControl.ServiceController("ElvaRia Online Upload Service")
                ' Only a Stopped service triggers the prompt; running or pending states leave msg
                ' empty, which clears the label.
                If sc.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                    'allow user to start the service and show status.
                    If CvUiUtil.ShowMessageEx(GetServiceInType(Of IRootForm)(),
                                              "ElvaRia Online Upload Service is not running. Do you want to start the service now?",
                                              "ElvaRia Online", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                        ElvaRia.Components.MediaEditor.ServiceHelper.StartService(True, "ElvaRia Online Upload Service")
                        ' If the service is not running within 40 seconds, WaitForStatus throws a
                        ' timeout exception. The generic catch logs it, and the label is not
                        ' updated.
                        sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, New TimeSpan(0, 0, 40))
                    End If
                    ' Reached when the user declines too, so the label explains the service is
                    ' still not started.
                    If sc.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                        msg = "(ElvaRia Online Upload Service hasn't been started.)"
                    End If
                End If
            End Using
            CvUiUtil.UpdateControlText(lblMessage, msg)
        Catch ex As Threading.ThreadAbortException
            ' Thread aborts pass through without being logged.
            Throw ex
        Catch ex As Exception
            ' Any other failure is only logged and the label keeps its previous text.
            ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{AB8245AA-AA7E-4D81-944F-80F0308F57A7}")
        End Try
    End Sub

    Private Sub DisplayServiceStatus(ByVal statusMsg As String)
        CvUiUtil.UpdateControlText(lblMessage, statusMsg)
    End Sub

    Protected Overrides Sub RegisterReceiver()
        MyBase.RegisterReceiver()

        ' A handler is attached only when its service resolves; a missing service is skipped
        ' silently.
        Dim svcCtrl = GetServiceInType(Of CvServiceController)()
        If svcCtrl IsNot Nothing Then
            AddHandler svcCtrl.ProcedureStarted, AddressOf ServiceController_ProcedureStarted
            AddHandler svcCtrl.ProcedureAborted, AddressOf ServiceController_ProcedureAborted
            AddHandler svcCtrl.ProcedureFinished, AddressOf ServiceController_ProcedureFinished
        End If
        Dim receiver = GetServiceInType(Of ServiceStateReceiver)()
        If receiver IsNot Nothing Then
            AddHandler receiver.ServiceStateReceived, AddressOf Receiver_OnServiceStateReceived
        End If
    End Sub

    Protected Overrides Sub UnregisterReceiver()
        ' Detaching mirrors RegisterReceiver in reverse, and happens before the base class
        ' unregisters its own receivers.
        Dim receiver = GetServiceInType(Of ServiceStateReceiver)()
        If receiver IsNot Nothing Then
            RemoveHandler receiver.ServiceStateReceived, AddressOf Receiver_OnServiceStateReceived
        End If
        Dim svcCtrl = GetServiceInType(Of CvServiceController)()
        If svcCtrl IsNot Nothing Then
            RemoveHandler svcCtrl.ProcedureStarted, AddressOf ServiceController_ProcedureStarted
            RemoveHandler svcCtrl.ProcedureAborted, AddressOf ServiceController_ProcedureAborted
            RemoveHandler svcCtrl.ProcedureFinished, AddressOf ServiceController_ProcedureFinished
        End If
        MyBase.UnregisterReceiver()
    End Sub
End Class
