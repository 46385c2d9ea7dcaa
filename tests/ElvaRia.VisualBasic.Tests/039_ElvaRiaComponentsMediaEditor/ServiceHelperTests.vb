Imports System.ServiceProcess
Imports ElvaRia.Components.MediaEditor
Imports Xunit

Namespace MediaEditorTests

    ''' <summary>
    ''' The service control manager is the registry-backed stand-in of stubs/ServiceControl.
    ''' </summary>
    <Collection("ElvaRia registry")>
    Public Class ServiceHelperTests
        Implements IDisposable

        Private Const Name As String = "ElvaRia Test Record Service"

        Public Sub New()
            ServiceControl.ServiceController.Install(Name)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ServiceControl.ServiceController.Delete(Name)
        End Sub

        <Fact>
        Public Sub StartAndStop_ChangeTheServiceState()
            Dim service As New ServiceControl.ServiceController(Name)

            Assert.True(ServiceHelper.StartService(True, Name))
            Assert.Equal(ServiceControllerStatus.Running, service.Status)
            Assert.True(ServiceHelper.StartService(True, Name))      ' already running
            Assert.True(ServiceHelper.StopService(True, Name))
            Assert.Equal(ServiceControllerStatus.Stopped, service.Status)
        End Sub

        <Fact>
        Public Sub UnknownService_GivesFalse()
            Assert.False(ServiceHelper.StartService(True, "No Such Service"))
            Assert.False(ServiceHelper.StopService(False, "No Such Service"))
        End Sub

    End Class

End Namespace
