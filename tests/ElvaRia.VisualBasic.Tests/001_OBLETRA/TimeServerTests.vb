Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Microsoft.Win32
Imports OBLETRA
Imports OBLETRA.Utility
Imports Xunit

Namespace OBLETRATests

    ''' <summary>Windows Time set-up: NTP settings into Mono's HKLM; w32tm is the stand-in in stubs/W32Time.</summary>
    Public Class TimeServerTests

        Private Const W32TimeKey As String = "SYSTEM\CurrentControlSet\Services\W32Time"

        Private Shared Function StubFolder(<CallerFilePath> Optional thisFile As String = "") As String
            Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(thisFile), "..", "..", "..", "stubs", "W32Time"))
        End Function

        <Fact>
        Public Sub GlobalTimeServerIsWrittenToRegistryBeforeServiceRestart()
            For Each subKey In {"Parameters", "Config", "TimeProviders\NtpClient", "TimeProviders\NtpServer"}
                Registry.LocalMachine.CreateSubKey(W32TimeKey & "\" & subKey).Close()
            Next
            Dim ts As New CV247TimeServer(AppSrc.CV247ConfigTool, TimeServerTypes.Global, "0.au.pool.ntp.org,0x1", Nothing)

            ' Mono has no service control manager: setting up the W32Time restart that ends the job throws.
            Assert.Throws(Of NotImplementedException)(Sub() ts.ConfigTimeServerRegistry())

            Using parameters = Registry.LocalMachine.OpenSubKey(W32TimeKey & "\Parameters")
                Assert.Equal("NTP", parameters.GetValue("Type"))
                Assert.Equal("0.au.pool.ntp.org,0x1", parameters.GetValue("NtpServer"))
            End Using
            Using config = Registry.LocalMachine.OpenSubKey(W32TimeKey & "\Config")
                Assert.Equal(5, config.GetValue("AnnounceFlags"))
            End Using
            Using client = Registry.LocalMachine.OpenSubKey(W32TimeKey & "\TimeProviders\NtpClient")
                Assert.Equal(900, client.GetValue("SpecialPollInterval"))
            End Using
        End Sub

        <Fact>
        Public Sub SyncWithTimeServerRunsW32tmAndReportsSuccess()
            Dim oldPath = Environment.GetEnvironmentVariable("PATH")
            Environment.SetEnvironmentVariable("PATH", StubFolder() & Path.PathSeparator & oldPath)
            Try
                Dim ts As New CV247TimeServer(AppSrc.CV247ConfigTool, TimeServerTypes.UserDefined, "ntp.local.example", Nothing)
                Dim exitCode As Integer = -1
                Dim message As String = Nothing
                Dim done As New ManualResetEvent(False)
                AddHandler ts._w32TMSyncExitEvent, Sub(code, msg)
                                                       exitCode = code
                                                       message = msg
                                                       done.Set()
                                                   End Sub

                ts.StartSyncLocalClockWithTimeServer()

                Assert.True(done.WaitOne(10000))
                Assert.Equal(0, exitCode)
                Assert.StartsWith("ElvaRia 24-7 Configuration Utility successfully synchronizes with User Defined Time Server at (ntp.local.example).", message)
            Finally
                Environment.SetEnvironmentVariable("PATH", oldPath)
            End Try
        End Sub

    End Class

End Namespace
