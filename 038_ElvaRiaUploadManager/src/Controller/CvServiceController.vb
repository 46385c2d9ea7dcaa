' Starts, stops or queries the upload Windows service in a worker run. The requested
' ServiceControllerStatus picks the action; the started event carries that request, and the
' finished event carries the status observed afterwards. Start and stop wait up to the 30-second
' timeout for the service to reach the target state. Stop then also waits for, or kills, any
' leftover processes with a fixed process name.
Imports ElvaRia.Components.MediaEditor
Imports System.ServiceProcess
Imports ServiceController = ServiceControl.ServiceController
Imports ElvaRiaPackageUtil

Namespace Controller

  Friend Class CvServiceController
    Inherits CvManagerThreadController

    ''' <summary>
    ''' 30 seconds, used both when waiting on a service state and, per process, when waiting for a
    ''' process to exit.
    ''' </summary>
    Private waitStatusTimeout As TimeSpan = New TimeSpan(TimeSpan.TicksPerSecond * 30)

    Protected Overrides Sub Run(ByVal parameter As Object)
      Try
        Dim servStatus As ServiceControllerStatus = ConvertParameter(Of ServiceControllerStatus)(parameter)

        Me.OnProcedureStarted(New CvServiceStatusChangingEventArgs() With {.IntendedServiveStatus = servStatus})

        ' 0 is not a defined ServiceControllerStatus; the helpers return it when the service is
        ' not found.
        Dim currentStatus As ServiceControllerStatus = 0
        If servStatus = ServiceControllerStatus.Running Then
          currentStatus = StartService()
        ElseIf servStatus = ServiceControllerStatus.Stopped Then
          currentStatus = StopService()
        Else
          ' Any other requested status, including the 0 produced by a missing parameter, only
          ' reads the current status.
          currentStatus = GetServiceStatus()
        End If

        Me.OnProcedureFinished(New CvServiceStatusChangedEventArgs() With {.CurrentServiceStatus = currentStatus})

      Catch ex As System.Exception
        Me.OnProcedureAborted(New CvEventArgs() With {.Exception = ex})
      End Try
    End Sub

    Private Function GetServiceStatus() As ServiceControllerStatus
      Using net As CvNetEx = New CvNetEx()
        Using service As ServiceController = net.GetServiceController("ElvaRia Online Upload Service")
          If service IsNot Nothing Then
            Return service.Status
          End If
        End Using
      End Using
      Return 0
    End Function

    Private Function StartService() As ServiceControllerStatus
      Using net As CvNetEx = New CvNetEx()
        Using service As ServiceController = net.GetServiceController("ElvaRia Online Upload Service")
          ' A missing service, or one already running, skips the start, and 0 is returned instead
          ' of its status.
          If service IsNot Nothing AndAlso service.Status <> ServiceControllerStatus.Running Then
            ServiceHelper.StartService(True, "ElvaRia Online Upload Service")
            service.WaitForStatus(ServiceControllerStatus.Running, Me.waitStatusTimeout)
            ' WaitForStatus can end on timeout, so the status is rechecked, and a service still
            ' not running becomes an exception and the aborted event.
            If service.Status <> ServiceControllerStatus.Running Then
              Throw New System.Exception("Cannot start service in a timely fashion")
            End If
            Return service.Status
          End If
        End Using
      End Using
      Return 0
    End Function

    Private Function StopService() As ServiceControllerStatus
      Using net As CvNetEx = New CvNetEx()
        Using service As ServiceController = net.GetServiceController("ElvaRia Online Upload Service")
          If service IsNot Nothing AndAlso service.Status <> ServiceControllerStatus.Stopped Then
            ServiceHelper.StopService(True, "ElvaRia Online Upload Service")
            service.WaitForStatus(ServiceControllerStatus.Stopped, Me.waitStatusTimeout)
            Dim status As ServiceControllerStatus = service.Status
            ' Leftover processes are cleared in up to two attempts; the exception is thrown only
            ' when both attempts report processes still present.
            If Not StopServiceProcess() AndAlso Not StopServiceProcess() Then
              Throw New System.Exception("Cannot stop service in a timely fashion")
            End If
            Return service.Status
          End If
        End Using
      End Using
      Return 0
    End Function

    Private Function StopServiceProcess() As Boolean

      Dim Processes As Process() = Process.GetProcessesByName("ElvaRiaHomeService")

      If Processes IsNot Nothing AndAlso Processes.Count > 0 Then
        For Each serviceProcess As Process In Processes
          Try
            ' Each process gets the full timeout to exit on its own before being killed, so two
            ' lingering processes can take up to 60 seconds per attempt.
            If Not serviceProcess.WaitForExit(CInt(Me.waitStatusTimeout.TotalMilliseconds)) Then
              serviceProcess.Kill()
            End If
          Catch ex As Exception
            Console.WriteLine(ex.ToString)
          End Try
        Next

        Processes = Process.GetProcessesByName("ElvaRiaHomeService")
      End If

      ' True when the second lookup finds no process, or when none existed to begin with.
      Return (Processes Is Nothing OrElse Processes.Count = 0)

    End Function

  End Class

End Namespace
