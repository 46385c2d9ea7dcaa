' Gives the user buttons to start or stop a service through a CvServiceController found with
' GetServiceInType, and mirrors that controller's procedure events back onto the buttons. Clicks
' only ask the controller for a target status. Visibility and button state change later, in the
' handlers for ProcedureStarted, ProcedureAborted and ProcedureFinished. Those handlers are
' attached in RegisterReceiver and detached in UnregisterReceiver.
Imports ElvaRia.CvControls
Imports ElvaRia.Upload.Manager.Controller
Imports ElvaRia.Upload.Components.IPC
Imports ElvaRiaPackageUtil
Imports CvUI

Friend Class ServiceControllerPanel
    Inherits ContentPanel

    Public Sub New()
        InitializeComponent()
        ' Each image button gets its own image list before the click handlers are attached, so the
        ' buttons can draw their states.
        btnStartService.InitializeImageList(My.Resources.GeneralButtonImages.restart_service_button, 38)
        btnStopService.InitializeImageList(My.Resources.GeneralButtonImages.stop_service_button, 38)
        AddHandler btnStartService.Click, AddressOf StartServiceButton_Click
        AddHandler btnStopService.Click, AddressOf StopServiceButton_Click
    End Sub

    ''' <summary>
    ''' Subscribes after the base registration, and UnregisterReceiver undoes the steps in reverse.
    ''' If no CvServiceController is available, nothing is wired and the buttons only issue requests
    ''' that are skipped.
    ''' </summary>
    Protected Overrides Sub RegisterReceiver()
        MyBase.RegisterReceiver()
        Dim ctr = Me.GetServiceInType(Of CvServiceController)()
        If ctr IsNot Nothing Then
            AddHandler ctr.ProcedureStarted, AddressOf ServiceController_ProcedureStarted
            AddHandler ctr.ProcedureAborted, AddressOf ServiceController_ProcedureAborted
            AddHandler ctr.ProcedureFinished, AddressOf ServiceController_ProcedureFinished
        End If
    End Sub

    Protected Overrides Sub UnregisterReceiver()
        Dim ctr = Me.GetServiceInType(Of CvServiceController)()
        If ctr IsNot Nothing Then
            RemoveHandler ctr.ProcedureStarted, AddressOf ServiceController_ProcedureStarted
            RemoveHandler ctr.ProcedureAborted, AddressOf ServiceController_ProcedureAborted
            RemoveHandler ctr.ProcedureFinished, AddressOf ServiceController_ProcedureFinished
        End If
        MyBase.UnregisterReceiver()
    End Sub

    ''' <summary>
    ''' A request is sent only when the controller exists and its Running flag is false.
    ''' </summary>
    Private Sub StartServiceButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim ctr = Me.GetServiceInType(Of CvServiceController)()
        If ctr IsNot Nothing AndAlso Not ctr.Running Then
            ctr.Start(ServiceProcess.ServiceControllerStatus.Running)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same guard as the start button and passes Stopped as the target status to the same
    ''' Start method.
    ''' </summary>
    Private Sub StopServiceButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim ctr = Me.GetServiceInType(Of CvServiceController)()
        If ctr IsNot Nothing AndAlso Not ctr.Running Then
            ctr.Start(ServiceProcess.ServiceControllerStatus.Stopped)
        End If
    End Sub

    ''' <summary>
    ''' The cast assumes this event always carries CvServiceStatusChangingEventArgs; any other
    ''' argument type throws InvalidCastException here.
    ''' </summary>
    Private Sub ServiceController_ProcedureStarted(ByVal sender As Object, ByVal e As EventArgs)
        Dim args = CType(e, CvServiceStatusChangingEventArgs)
        Console.WriteLine("Service is changing to {0}", args.IntendedServiveStatus.ToString())
    End Sub

    Private Sub ServiceController_ProcedureAborted(ByVal sender As Object, ByVal e As EventArgs)
        Dim error_message As String = Nothing
        Dim args = CType(e, CvEventArgs)
        ' Thread aborts and cancellations are treated as quiet endings, so only other failures
        ' produce a message. An exception whose Message is empty also shows nothing.
        If args.Exception IsNot Nothing AndAlso _
            TypeOf args.Exception IsNot System.Threading.ThreadAbortException AndAlso _
            TypeOf args.Exception IsNot OperationCanceledException Then
            error_message = args.Exception.Message
        End If
        If Not String.IsNullOrEmpty(error_message) Then
            ShowSimpleErrorMessage(error_message)
        End If
        ' Both buttons return to Normal whether or not an error was shown, so the panel is usable
        ' again after an abort.
        btnStartService.CurrentState = ImageButton.ImageButtonStates.Normal
        btnStopService.CurrentState = ImageButton.ImageButtonStates.Normal
    End Sub

    Private Sub ServiceController_ProcedureFinished(ByVal sender As Object, ByVal e As EventArgs)
        Dim args = CType(e, CvServiceStatusChangedEventArgs)
        ' A status equal to Nothing (the default value) hides both buttons. Running shows only
        ' Stop, and Stopped shows only Start. Any other status, such as a pending one, leaves
        ' visibility as it was.
        If args.CurrentServiceStatus = Nothing Then
            CvUiUtil.UpdateControlVisibleStatus(btnStartService, False)
            CvUiUtil.UpdateControlVisibleStatus(btnStopService, False)
        ElseIf args.CurrentServiceStatus = ServiceProcess.ServiceControllerStatus.Running Then
            CvUiUtil.UpdateControlVisibleStatus(btnStartService, False)
            CvUiUtil.UpdateControlVisibleStatus(btnStopService, True)
        ElseIf args.CurrentServiceStatus = ServiceProcess.ServiceControllerStatus.Stopped Then
            CvUiUtil.UpdateControlVisibleStatus(btnStartService, True)
            CvUiUtil.UpdateControlVisibleStatus(btnStopService, False)
        End If
        ' Button states are reset after every finish, whatever the resulting status.
        btnStartService.CurrentState = ImageButton.ImageButtonStates.Normal
        btnStopService.CurrentState = ImageButton.ImageButtonStates.Normal
    End Sub

End Class
