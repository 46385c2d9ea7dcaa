Imports System.Threading
Imports CaptureAndConvert
Imports CaptureAndConvert.Utilities
Imports ElvaRia.CvControls
Imports System.ServiceProcess
Imports ElvaRia.Components.MediaEditor

''' <summary>
''' Stops or starts the recording service and reports each step on a load screen, which is shown as
''' soon as an instance is built.
''' </summary>
Public Class CDVRServiceController

    Public Event EventDVRServiceStop As EventHandler


    ''' <summary>
    ''' Set and shown by either constructor. After CloseLoadScreen it is Nothing, so any later
    ''' status update throws NullReferenceException, which the check methods catch.
    ''' </summary>
    Private Property loadScreen() As CVBasicLoadScreen

    Public Sub New(ByVal newLoadScreen As CVBasicLoadScreen)
        Me.loadScreen = newLoadScreen
        Me.loadScreen.ShowInTaskbar = False
        Me.loadScreen.Show()
    End Sub

    ' risky when passing as param but either both of string msg or the newLoadScreen passed the same value or we should not pass
    Public Sub New(ByVal initMag As String)
        Me.loadScreen = New CVBasicLoadScreen(initMag, 300, 65)
        Me.loadScreen.ShowInTaskbar = False
        Me.loadScreen.Show()
    End Sub

    ''' <summary>
    ''' Returns True only when the service ends up Stopped, either because it already was or because
    ''' the user agreed to stop it. An exception outside the inner stop block shows a message and
    ''' returns False.
    ''' </summary>
    Public Function CheckAndStopDVRRecordingService() As Boolean

        ' Target status for the wait after a stop the user has approved.
        Const preWaitStopWaitForStatus As System.ServiceProcess.ServiceControllerStatus = ServiceControllerStatus.Stopped
        ' True if Record service is stopped 
        Dim ret As Boolean = False

        Try
            UpdateDVRLoadScreenMsg("Checking ElvaRia DVR Recording Service.", 2000)

            ' veiwer check did not have the loop here but StartDVRMaintenanceProcess
            Using sc = New ServiceController
                ' "." addresses the local machine.
                sc.MachineName = "."
                sc.ServiceName = "ElvaRia DVR Record Service"
                'used by sc.Status
                sc.Refresh()
                
                Log("ElvaRia DVR Recording Service status - " & [Enum].GetName(GetType(ServiceControllerStatus), sc.Status))

                Dim showDvrCheck As Boolean = False
                ' Only the pending states, Running and Stopped are handled. Any other status leaves ret False
                ' and skips the prompt.
                Select Case sc.Status
                    Case ServiceControllerStatus.StopPending, ServiceControllerStatus.StartPending
                        Dim sStatus As String = ""
                        Dim desiredStaus As System.ServiceProcess.ServiceControllerStatus
                        Select Case sc.Status
                            Case ServiceControllerStatus.StartPending
                                sStatus = "starting"
                                desiredStaus = ServiceControllerStatus.Running
                            Case ServiceControllerStatus.StopPending
                                sStatus = "stopping"
                                desiredStaus = ServiceControllerStatus.Stopped
                        End Select
                        UpdateDVRLoadScreenMsg(String.Format("ElvaRia DVR Recording Service is {0}.", sStatus), 2000)
                        ' The wait runs on its own thread, but Join blocks this one, so the caller
                        ' waits up to the 30-second timeout in OnWaitForDVRRecordingServiceStatus.
                        Dim t1 As Thread = ThreadFactory.CreateThread(AddressOf Me.OnWaitForDVRRecordingServiceStatus)
                        t1.Start(New ServiceStatusCheckWrapper() With {.m_serviceController = sc, .m_serviceStatus = desiredStaus})
                        t1.Join()
                        
                        ' ServiceController caches Status. Without Refresh, the check below would see
                        ' the status from before the wait.
                        sc.Refresh()
                        ' the reason to use refresh is you want to refresh the status 'install' 
                        If Not sc.Status = desiredStaus Then
                            UpdateDVRLoadScreenMsg("ElvaRia DVR Recording Service encountered an error.", 2000, False)
                        End If
                        ' A service that is not stopped after the wait is handled like a running one and
                        ' goes to the prompt.
                        If sc.Status = ServiceControllerStatus.Stopped Then
                            ret = True
                        Else
                            showDvrCheck = True
                        End If

                    Case ServiceControllerStatus.Running
                        UpdateDVRLoadScreenMsg(String.Format("ElvaRia DVR Recording Service is running."))
                        showDvrCheck = True
                    Case ServiceControllerStatus.Stopped
                        ' 8/7/09
                        ret = True
                End Select
                
                ' Answering No leaves ret False.
                If showDvrCheck Then
                    If MsgBox(String.Format("The ElvaRia Digital Video Recorder has detected that the {0} is running. The service must be stopped before changing the ElvaRia DVR recording folder.", "ElvaRia DVR Recording Service") & vbNewLine & vbNewLine & _
                        String.Format("Do you wish to continue to stop the {0}?", "ElvaRia DVR Recording Service"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "ElvaRia Digital Video Recorder") = MsgBoxResult.Yes Then


                        UpdateDVRLoadScreenMsg("Stop ElvaRia DVR Recording Service.", 2000)
                        Try
                            ServiceHelper.StopService(True, "ElvaRia DVR Record Service")

                            ' After the stop request, wait up to 30 seconds for Stopped, then re-read
                            ' the status.
                            Dim t2 As Thread = ThreadFactory.CreateThread(AddressOf Me.OnWaitForDVRRecordingServiceStatus)
                            t2.Start(New ServiceStatusCheckWrapper() With {.m_serviceController = sc, .m_serviceStatus = preWaitStopWaitForStatus})
                            t2.Join()
                            sc.Refresh()
                            ' The stop event is raised whether or not Stopped was reached. Only ret
                            ' tells which.
                            If sc.Status = ServiceControllerStatus.Stopped Then
                                ret = True
                                UpdateDVRLoadScreenMsg("ElvaRia DVR Recording Service is stopped.")
                            End If

                            ' Raise stop event
                            RaiseEvent EventDVRServiceStop(Me, EventArgs.Empty)

                        Catch ex As Exception
                            ' Any failure to stop or wait falls back to killing the first process with
                            ' that name. If none exists, indexing the empty array throws and the empty
                            ' Catch ignores it. ret is not set here.
                            LogException(ex)
                            ' 11/03/2009 Try to force kil the DVR service
                            Dim arrRecService As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcessesByName("ElvaRiaDVRRecordService")
                            Try
                                arrRecService(0).Kill()
                            Catch ex1 As Exception
                            End Try
                        End Try
                    End If
                End If
            End Using
            ' 8/7/09
            Return ret

        Catch ex As Exception
            MsgBox(String.Format("ElvaRia Digital Video Recorder could not detect {0} status.", "ElvaRia DVR Recording Service") & _
                vbNewLine & vbNewLine & "Please restart the ElvaRia Digital Video Recorder.", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Aims to leave the service Running under the local system account. Pending states are waited
    ''' out first, and one that does not settle gets a stop request. Returns True only when Running
    ''' is seen at the end. Errors show a message and return False.
    ''' </summary>
    Function CheckAndStartDVRRecordingService() As Boolean
        Dim ret As Boolean = False

        Try
            UpdateDVRLoadScreenMsg("Checking ElvaRia DVR Recording Service.", 2000)

            Dim startService As Boolean = False
            Dim startUsingLocalSystemAccount As Boolean = False


            Using sc As New System.ServiceProcess.ServiceController()
                sc.MachineName = "."
                sc.ServiceName = "ElvaRia DVR Record Service"
                sc.Refresh()

                Log("ElvaRia DVR Recording Service status - " & [Enum].GetName(GetType(ServiceControllerStatus), sc.Status))

                ' note that only viewer as start and stop display msg on load screen
                If sc.Status = ServiceControllerStatus.StartPending OrElse sc.Status = ServiceControllerStatus.StopPending Then
                    Dim sStatus As String = ""
                    Dim desiredStaus As System.ServiceProcess.ServiceControllerStatus
                    Select Case sc.Status
                        Case ServiceControllerStatus.StartPending
                            sStatus = "starting"
                            desiredStaus = ServiceControllerStatus.Running
                        Case ServiceControllerStatus.StopPending
                            sStatus = "stopping"
                            desiredStaus = ServiceControllerStatus.Stopped
                    End Select
                    UpdateDVRLoadScreenMsg(String.Format("ElvaRia DVR Recording Service is {0}.", sStatus), 2000)
                    Dim t1 As Thread = ThreadFactory.CreateThread(AddressOf Me.OnWaitForDVRRecordingServiceStatus)
                    t1.Start(New ServiceStatusCheckWrapper() With {.m_serviceController = sc, .m_serviceStatus = desiredStaus})
                    t1.Join()

                    sc.Refresh()
                    If Not sc.Status = desiredStaus Then
                        UpdateDVRLoadScreenMsg("ElvaRia DVR Recording Service encountered an error.", 2000, False)

                        ' The follow-up wait after the stop targets Stopped.
                        UpdateDVRLoadScreenMsg("Stop ElvaRia DVR Recording Service.", 2000)
                        Try
                            ServiceHelper.StopService(True, "ElvaRia DVR Record Service")

                            t1 = ThreadFactory.CreateThread(AddressOf Me.OnWaitForDVRRecordingServiceStatus)
                            t1.Start(New ServiceStatusCheckWrapper() With {.m_serviceController = sc, .m_serviceStatus = ServiceControllerStatus.Stopped})
                            t1.Join()
                        
                        Catch ex As Exception
                            ' S110910 - Crash, failed to catch.  Something else uncaught at a higher level
                            LogException(ex)
                            ' 11/03/2009,  A hard shut down will close the msg window and has a chance not to block the view then can not close the view
                            ' Try to force kill the DVR service
                            Dim arrRecService As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcessesByName("ElvaRiaDVRRecordService")
                            Try
                                ' As in the stop check, a missing process makes the index throw, which
                                ' is ignored.
                                arrRecService(0).Kill()
                            Catch ex1 As Exception
                            End Try
                        End Try
                        ' End of viewer only part
                    End If
                End If

                ' Re-read the status so the choices below see the state after any waiting or killing.
                sc.Refresh()
                
                Using sscLoadSceen As New DVRRecordingServiceLogInForm()

                    ' Check service and state the question for prompt 
                    sscLoadSceen.CheckServiceCredential()

                    ' when you come to this branch,  CheckAndStartDVRRecordingService
                    ' ServiceControllerStatus.Stopped not a good choice of check
                    ' Basically even it does not checked our our service is not likely be up  

                    Select Case sc.Status
                        ' Any status other than Stopped or Running leaves both flags False, so nothing is
                        ' started and ret stays False.
                        Case ServiceControllerStatus.Stopped
                            If sscLoadSceen.IsServiceLogOnAsLocalSystemAccount = True Then
                                startService = True
                            Else
                                startUsingLocalSystemAccount = True
                            End If

                        Case ServiceControllerStatus.Running
                            If sscLoadSceen.IsServiceLogOnAsLocalSystemAccount = True Then
                                ' service is up already, start again only if we need to switch log on account 
                                ret = True
                                UpdateDVRLoadScreenMsg("ElvaRia DVR Recording Service has started.", 2000)
                                ' note that only viewer as start and stop display msg on load screen                        
                            Else
                                ' A running service on another account is stopped so its log-on account
                                ' can be changed. The switch goes ahead even if Stopped is not reached
                                ' within the wait.
                                UpdateDVRLoadScreenMsg("Stopping ElvaRia DVR Recording Service.", 2000)
                                ServiceHelper.StopService(True, "ElvaRia DVR Record Service")
                                ' so  we switching the log on type by have first to stop the current service 
                                Dim t2 As Thread = ThreadFactory.CreateThread(AddressOf Me.OnWaitForDVRRecordingServiceStatus)
                                t2.Start(New ServiceStatusCheckWrapper() With {.m_serviceController = sc, .m_serviceStatus = ServiceControllerStatus.Stopped})
                                t2.Join()
                                sc.Refresh()
                                If sc.Status = ServiceControllerStatus.Stopped Then
                                    UpdateDVRLoadScreenMsg("ElvaRia DVR Recording Service is stopped.", 2000)
                                End If

                                startUsingLocalSystemAccount = True
                            End If
                    End Select

                    ' Note that both BackGround DVR MGR proecss and Service Controller form will do this
                    ' Concern already started by backGround process race condition

                    ' Actually background::startBGprocess will do the exact check_service_credential as this startServiceCode
                    ' If credential not match, then the bg will not start the record serv and this will be the real controller
                    ' the case we care, is if the service is running in correct account and we do want to restart it (stop but not start then start)

                    If startUsingLocalSystemAccount = True Then
                        ' The start goes ahead only if saving the local system credential returns True.
                        startService = sscLoadSceen.SaveLocalSystemCredential()
                        If startService = False Then
                            ' Error S110907a
                            UpdateDVRLoadScreenMsg("ElvaRia DVR Recording Service is not started.", 2000)
                                
                        End If
                    End If

                End Using
                ' please make sure that  mainLoadScreen.ShowWaitMsg = False  before loading controller form
                '  the other condition for start 
                If startService Then

                    Try
                        UpdateDVRLoadScreenMsg("ElvaRia DVR Recording Service is starting.", 2000)
                            
                        ' The wait is skipped when StartService returns False, but the status is still
                        ' re-read below.
                        If ServiceHelper.StartService(True, "ElvaRia DVR Record Service") Then
                            Dim t2 As Thread = ThreadFactory.CreateThread(AddressOf Me.OnWaitForDVRRecordingServiceStatus)
                            t2.Start(New ServiceStatusCheckWrapper() With {.m_serviceController = sc, .m_serviceStatus = ServiceControllerStatus.Running})
                            t2.Join()
                        End If

                        sc.Refresh()
                        If sc.Status = ServiceControllerStatus.Running Then
                            ret = True
                            ' 8/7/09
                            UpdateDVRLoadScreenMsg("ElvaRia DVR Recording Service has started.", 2000)
                            ' note that only viewer as start and stop display msg on load screen                        

                        End If
                    Catch ex As Exception
                        ' Start errors are reported here and do not reach the outer Catch. ret stays
                        ' False and is still logged.
                        MsgBox(String.Format("ElvaRia Digital Video Recorder could not start {0}.", "ElvaRia DVR Recording Service") & _
                                  vbNewLine & vbNewLine & "Please restart the ElvaRia Digital Video Recorder." & _
                                  vbNewLine & vbNewLine & "Error Message:" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "ElvaRia Digital Video Recorder")

                    End Try
                End If

            End Using
            Log("dvrServiceStarted: " & ret.ToString())
            Return ret
                
        Catch ex As Exception
            MsgBox(String.Format("ElvaRia Digital Video Recorder could not detect {0} status.", "ElvaRia DVR Recording Service") & _
                vbNewLine & vbNewLine & "Please restart the ElvaRia Digital Video Recorder.", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
            Return False
        End Try

    End Function

    Public Sub CloseLoadScreen()
        ' Any status update after this throws until a new instance is built.
        loadScreen.Dispose()
        loadScreen = Nothing
    End Sub

    ' if we want to allow cancel wait and move on then that code can be implemented in this procedure.
    ' requie you to know what control you will need to enable to let the user press the leave button
    Private Sub OnWaitForDVRRecordingServiceStatus(ByVal sscw As Object)
        Try
            Dim data As ServiceStatusCheckWrapper = CType(sscw, ServiceStatusCheckWrapper)
            ' Nothing skips the wait. A wrapper of another type makes CType throw
            ' InvalidCastException, which is only logged.
            If IsNothing(data) Then
            Else
                ' Blocks for at most 30 seconds. On timeout WaitForStatus throws, and that is only
                ' logged, so every caller re-reads Status after Join.
                data.m_serviceController.WaitForStatus(data.m_serviceStatus, New TimeSpan(0, 0, 30))
            End If
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

    Protected Sub UpdateDVRLoadScreenMsg(ByVal msg As String, Optional ByVal onScreen As Integer = 2000, Optional ByVal showWait As Boolean = True)
        ' onScreen is passed through unchanged. With showWait, a blank line and a wait notice are
        ' appended to the message.
        loadScreen.UpdateMessage(msg & If(showWait, vbNewLine & vbNewLine & "Please wait...", ""), onScreen)
    End Sub


    ''' <summary>
    ''' These logging members are Overridable, so a subclass can send output elsewhere.
    ''' </summary>
    Protected Overridable Sub LogException(ByVal ex As Exception)
        CaptureAndConvert.Utilities.Logger.Log(ex.ToString)
    End Sub

    Protected Overridable Sub LnLog(ByVal msg As String)
        CaptureAndConvert.Utilities.Logger.LnLog(msg)
    End Sub

    Protected Overridable Sub Log(ByVal msg As String)
        CaptureAndConvert.Utilities.Logger.Log(msg)
    End Sub

    Protected Overridable Sub LogLn(ByVal msg As String)
        CaptureAndConvert.Utilities.Logger.LogLn(msg)
    End Sub


End Class
