' Adds account-information work to a content panel. It subscribes to the started, aborted and
' finished events of two services: an account querier and an account update controller. Either one
' is started under a shared mutex, and not while either is already running. RegisterReceiver and
' UnregisterReceiver must be called as a pair so that handlers are added to and removed from the
' same services. While a procedure runs, the panel is disabled. On abort, the error is logged and
' shown only if this panel started the procedure.
Imports ElvaRia.Upload.Manager.Controller
Imports ElvaRiaPackageUtil
Imports ElvaRiaPackageUtil.Log
Imports System.Threading

Partial Class ContentPanelWithAccountInfo
    Inherits ContentPanel

    ''' <summary>
    ''' Time StartAccountController waits for the mutex; if it is not acquired within 5000 ms,
    ''' nothing is started and False is returned.
    ''' </summary>
    Private Const ACQUIRE_MUTEX_TIMEOUT As Integer = 5000 'ms
    ''' <summary>
    ''' Name passed to CreateMutex, so every panel built here gets its lock from the same
    ''' identifier.
    ''' </summary>
    Private Const GLOBAL_MUTEX_ID As String = "Global\{B6B7B5FA-D41A-407E-960F-68CD0CE8D54E}"
    Private accessMutex As Mutex

    Public Sub New()
        InitializeComponent()

        accessMutex = ElvaRia.Data.Local.WaitHandleCreator.CreateMutex(GLOBAL_MUTEX_ID)
    End Sub

#Region "Account Data Update Functions"

    ''' <summary>
    ''' Each service is subscribed only if it is registered; a missing service is skipped without
    ''' error.
    ''' </summary>
    Protected Overrides Sub RegisterReceiver()
        MyBase.RegisterReceiver()

        Dim querier As CvOnlineAccountInfoQuerier = GetServiceInType(Of CvOnlineAccountInfoQuerier)()
        If Not querier Is Nothing Then
            AddHandler querier.ProcedureAborted, AddressOf AccountInfoQuerier_Aborted
            AddHandler querier.ProcedureFinished, AddressOf AccountInfoQuerier_Finished
            AddHandler querier.ProcedureStarted, AddressOf AccountInfoQuerier_Started
        End If

        Dim controller As CvOnlineAccountInfoController = GetServiceInType(Of CvOnlineAccountInfoController)()
        If Not controller Is Nothing Then
            AddHandler controller.ProcedureAborted, AddressOf AccountInfoController_Aborted
            AddHandler controller.ProcedureFinished, AddressOf AccountInfoController_Finished
            AddHandler controller.ProcedureStarted, AddressOf AccountInfoController_Started
        End If
    End Sub

    ''' <summary>
    ''' Detaches in the reverse order of RegisterReceiver, before the base class tears down its own
    ''' receivers; the same AddressOf targets are needed so that RemoveHandler matches the delegates
    ''' that were added.
    ''' </summary>
    Protected Overrides Sub UnregisterReceiver()
        Dim controller As CvOnlineAccountInfoController = GetServiceInType(Of CvOnlineAccountInfoController)()
        If Not controller Is Nothing Then
            RemoveHandler controller.ProcedureAborted, AddressOf AccountInfoController_Aborted
            RemoveHandler controller.ProcedureFinished, AddressOf AccountInfoController_Finished
            RemoveHandler controller.ProcedureStarted, AddressOf AccountInfoController_Started
        End If

        Dim querier As CvOnlineAccountInfoQuerier = GetServiceInType(Of CvOnlineAccountInfoQuerier)()
        If Not querier Is Nothing Then
            RemoveHandler querier.ProcedureAborted, AddressOf AccountInfoQuerier_Aborted
            RemoveHandler querier.ProcedureFinished, AddressOf AccountInfoQuerier_Finished
            RemoveHandler querier.ProcedureStarted, AddressOf AccountInfoQuerier_Started
        End If

        MyBase.UnregisterReceiver()
    End Sub

    Private Function IsAccountControllersRunning() As Boolean
        ' A Nothing result from IsControllerRunning counts as not running.
        If IsControllerRunning(Of CvOnlineAccountInfoQuerier)().GetValueOrDefault(False) Then
            Return True
        ElseIf IsControllerRunning(Of CvOnlineAccountInfoController)().GetValueOrDefault(False) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Holds the mutex across both the running check and the start, so two callers using this mutex
    ''' cannot both pass the check. Returns False on a timeout, when either controller is already
    ''' running, or when any step throws.
    ''' </summary>
    Private Function StartAccountController(Of T As CvManagerThreadController)(ByVal parameter As Object) As Boolean
        Dim mutexAquired As Boolean = False

        Try
            Try
                mutexAquired = accessMutex.WaitOne(ACQUIRE_MUTEX_TIMEOUT, False)
            Catch ex As AbandonedMutexException
                ' The wait still took ownership of the lock, so it is used and released below.
                mutexAquired = True
            End Try
            If mutexAquired AndAlso Not IsAccountControllersRunning() Then
                ' A Return inside Try still passes through Finally, so the mutex is released after
                ' StartController returns.
                Return StartController(Of T)(parameter, Me)
            End If
        Catch ex As Exception
        Finally
            ' Only an acquired mutex is released, because ReleaseMutex on a mutex this thread does
            ' not own throws.
            If mutexAquired Then
                accessMutex.ReleaseMutex()
            End If
        End Try

        Return False
    End Function

#Region "Querier"

    Protected ReadOnly Property QueryRunning As Boolean
        Get
            If IsControllerRunning(Of CvOnlineAccountInfoQuerier)().GetValueOrDefault(False) Then
                Return True
            End If

            Return False
        End Get
    End Property

    Protected Function StartQueryAccountInfo() As Boolean
        Return StartAccountController(Of CvOnlineAccountInfoQuerier)(Nothing)
    End Function

    Protected Overridable Sub AccountInfoQuerier_Started(ByVal sender As Object, ByVal e As EventArgs)

        ' The wait cursor and disabling apply to any querier start, not only one begun by this
        ' panel.
        CvUiUtil.UpdateControlCursor(Me, Cursors.WaitCursor)
        If Me.Enabled Then
            CvUiUtil.UpdateControlEnableStatus(Me, False)
        End If
    End Sub

    Protected Overridable Sub AccountInfoQuerier_Aborted(ByVal sender As Object, ByVal e As EventArgs)
        ' The error is reported only when this panel is the calling component, so other panels
        ' sharing the querier do not each show it. The re-enable below runs in every case.
        If CType(sender, CvOnlineAccountInfoQuerier).CallingComponent Is Me Then
            With CType(e, CvEventArgs)
                LoggerManager(Of ManagerLogger).RecordMessage(.Exception, Nothing, "{9E14C361-2D70-4FD5-8A6F-83B0DC77CCA3}")
                ShowSimpleErrorMessage(.Exception.Message)
            End With
        End If

        If Not Me.Enabled Then
            CvUiUtil.UpdateControlEnableStatus(Me, True)
        End If
        CvUiUtil.UpdateControlCursor(Me, Cursors.Default)
    End Sub

    Protected Overridable Sub AccountInfoQuerier_Finished(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.Enabled Then
            CvUiUtil.UpdateControlEnableStatus(Me, True)
        End If
        CvUiUtil.UpdateControlCursor(Me, Cursors.Default)
    End Sub

#End Region
#Region "Controller"

    Protected ReadOnly Property UpdateRunning As Boolean
        Get
            If IsControllerRunning(Of CvOnlineAccountInfoController)().GetValueOrDefault(False) Then
                Return True
            End If

            Return False
        End Get
    End Property

    Protected Function StartUpdateAccountInfo(ByVal cmdOption As CvOnlineAccountInfoController.CommandOptions) As Boolean
        Return StartAccountController(Of CvOnlineAccountInfoController)(cmdOption)
    End Function

    ''' <summary>
    ''' The panel is disabled for any update, but the wait cursor appears only when this panel
    ''' started it. Aborted and Finished reset the cursor under the same condition.
    ''' </summary>
    Protected Overridable Sub AccountInfoController_Started(ByVal sender As Object, ByVal e As EventArgs)
        If Me.Enabled Then
            CvUiUtil.UpdateControlEnableStatus(Me, False)
        End If

        Dim controller As CvOnlineAccountInfoController = GetServiceInType(Of CvOnlineAccountInfoController)()
        If Not controller Is Nothing AndAlso controller.CallingComponent Is Me Then
            CvUiUtil.UpdateControlCursor(Me, Cursors.WaitCursor)
        End If
    End Sub

    Protected Overridable Sub AccountInfoController_Aborted(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.Enabled Then
            CvUiUtil.UpdateControlEnableStatus(Me, True)
        End If

        ' Unlike the querier handlers, the controller here is looked up as a service instead of
        ' being taken from sender.
        Dim controller As CvOnlineAccountInfoController = GetServiceInType(Of CvOnlineAccountInfoController)()
        If Not controller Is Nothing AndAlso controller.CallingComponent Is Me Then
            With CType(e, CvEventArgs)
                LoggerManager(Of ManagerLogger).RecordMessage(.Exception, Nothing, "{9E14C361-2D70-4FD5-8A6F-83B0DC77CCA3}")
                ShowSimpleErrorMessage(.Exception.Message)

                CvUiUtil.UpdateControlCursor(Me, Cursors.Default)
            End With
        End If
    End Sub

    Protected Overridable Sub AccountInfoController_Finished(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.Enabled Then
            CvUiUtil.UpdateControlEnableStatus(Me, True)
        End If

        Dim controller As CvOnlineAccountInfoController = GetServiceInType(Of CvOnlineAccountInfoController)()
        If Not controller Is Nothing AndAlso controller.CallingComponent Is Me Then
            CvUiUtil.UpdateControlCursor(Me, Cursors.Default)
        End If
    End Sub

#End Region
#End Region

End Class
