Imports System.ServiceProcess

''' <summary>
''' Starts and stops Windows services by name, for the programs that manage the product's services.
''' The service control manager is the stand-in of stubs/ServiceControl here.
''' </summary>
Public Class ServiceHelper

    ''' <summary>
    ''' How long a waiting call waits for the service to reach the asked state.
    ''' </summary>
    Private Shared ReadOnly WaitTimeout As TimeSpan = TimeSpan.FromSeconds(30)

    ''' <summary>
    ''' Starts the service unless it is running already. With wait, returns only once it runs;
    ''' False when it does not run in time, is not installed or cannot be started.
    ''' </summary>
    Public Shared Function StartService(ByVal wait As Boolean, ByVal serviceName As String) As Boolean
        Return ChangeStatus(wait, serviceName, ServiceControllerStatus.Running)
    End Function

    ''' <summary>
    ''' Stops the service unless it is stopped already; the results are those of StartService.
    ''' </summary>
    Public Shared Function StopService(ByVal wait As Boolean, ByVal serviceName As String) As Boolean
        Return ChangeStatus(wait, serviceName, ServiceControllerStatus.Stopped)
    End Function

    Private Shared Function ChangeStatus(ByVal wait As Boolean, ByVal serviceName As String, ByVal wanted As ServiceControllerStatus) As Boolean
        Try
            Using sc As New ServiceControl.ServiceController(serviceName)
                If sc.Status <> wanted Then
                    If wanted = ServiceControllerStatus.Running Then
                        If sc.Status <> ServiceControllerStatus.StartPending Then sc.Start()
                    ElseIf sc.Status <> ServiceControllerStatus.StopPending Then
                        sc.Stop()
                    End If
                    If wait Then sc.WaitForStatus(wanted, WaitTimeout)
                End If
            End Using
            Return True
        Catch ex As Exception
            Trace.WriteLine(String.Format("Cannot bring service {0} to {1}: {2}", serviceName, wanted, ex.Message))
            Return False
        End Try
    End Function

End Class
