' Public holder pairing a service controller with a status; they start as Nothing and Stopped
' until callers assign them.
Option Explicit On

Imports System.ServiceProcess
Imports System.Security.Principal
Imports System.Timers
Imports Microsoft.VisualBasic

Public Class ServiceStatusCheckWrapper
    Public m_serviceController As ServiceController = Nothing
    Public m_serviceStatus As ServiceControllerStatus = System.ServiceProcess.ServiceControllerStatus.Stopped

    Public Sub New()

    End Sub


End Class
