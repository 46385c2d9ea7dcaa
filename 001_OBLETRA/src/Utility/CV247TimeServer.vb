' Points the Windows Time service (W32Time) at a chosen time source and reports how a clock sync
' went. ConfigTimeServerRegistry either runs w32tm so the clock follows the domain hierarchy, or
' writes NTP client and server values under the W32Time registry keys. It then restarts the
' service when its flag says something changed. StartSyncLocalClockWithTimeServer runs w32tm
' /config /update and then /resync /rediscover; the second process's Exited handler turns its exit
' code and output into a message raised through _w32TMSyncExitEvent.
' StopSyncLocalClockWithTimeServer detaches that handler and kills the process, and all logging
' goes through three helpers that share one static lock and do nothing while LogFile is Nothing.
Imports System
Imports Microsoft.VisualBasic
Imports System.Diagnostics
Imports System.IO
Imports System.ServiceProcess
Imports Microsoft.Win32

Namespace Utility

#Region "Class CV247TimeServer : Implements IDisposable"
Public Class CV247TimeServer : Implements IDisposable
    ''' <summary>
    ''' Raised only from WTS32tmExited, with the w32tm exit code and a message for the user.
    ''' Handlers may not run on the thread that started the sync.
    ''' </summary>
    Public Event _w32TMSyncExitEvent As WindowsTimeServiceExitEvent
    ''' <summary>
    ''' Display name chosen from AppSource by the full constructor. It stays Nothing after the
    ''' parameterless constructor or for an AppSource not listed there, and string concatenation
    ''' then contributes an empty string to the sync messages.
    ''' </summary>
    Private _appSrcDesc As String
    ''' <summary>
    ''' Holds the current w32tm child process. StartSyncLocalClockWithTimeServer replaces it,
    ''' DisposeW32TimeProcess closes it but leaves the reference in place, and
    ''' StopSyncLocalClockWithTimeServer tests it against Nothing.
    ''' </summary>
    Private _wtsSyncProcess As Process
    ''' <summary>
    ''' Set once cleanup has run, so a second Dispose does nothing. Because it is assigned inside
    ''' the Try after the cleanup calls, an exception during cleanup leaves it False and the next
    ''' Dispose tries again.
    ''' </summary>
    Private _disposed As Boolean = False

    Private Shared _cv247TS As CV247TimeServer
    ''' <summary>
    ''' Lazily creates one shared instance with the parameterless constructor. Its properties start
    ''' at their defaults, including a Nothing LogFile that keeps logging silent, until a caller
    ''' sets them. Instances built with New are separate from this one.
    ''' </summary>
    Public Shared Function Instance() As CV247TimeServer
        If IsNothing(_cv247TS) Then
            _cv247TS = New CV247TimeServer()
        End If
        Return _cv247TS
    End Function

    ''' <summary>
    ''' Shared by every instance, so log writes from different instances and from the Exited handler
    ''' are serialized, even when they go to different listeners.
    ''' </summary>
    Private Shared _logSyncLockObj As New Object

#Region "Class Properties"
    Public Property LogFile() As System.Diagnostics.TextWriterTraceListener
    Public Property TimeServerType() As TimeServerTypes
    Public Property TimeServerTypeDesc() As String
    Public Property TimeServerAddress() As String
    Public Property AppSource() As AppSrc
#End Region

#Region "Class Functions"
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Stores the settings and derives the two description strings used in log lines and sync
    ''' messages. The listener is only referenced here, not opened.
    ''' </summary>
    Public Sub New(ByVal cvAppSrc As AppSrc, ByVal cvTimeServerType As TimeServerTypes, ByVal cvtimeServerAddress As String, ByVal _log As System.Diagnostics.TextWriterTraceListener)
        AppSource = cvAppSrc
        TimeServerType = cvTimeServerType
        TimeServerAddress = cvtimeServerAddress
        LogFile = _log

        Select Case AppSource
            Case AppSrc.CV247ConfigTool
                _appSrcDesc = "ElvaRia 24-7 Configuration Utility"
            Case AppSrc.CV247Installer
                _appSrcDesc = "ElvaRia 24-7 Install Application"
            Case AppSrc.CV247Upgrader
                _appSrcDesc = "ElvaRia 24-7 Upgrade Application"
            Case AppSrc.CV247RecordService
                _appSrcDesc = "ElvaRia 24-7 Recording Service"
        End Select


        ' As with AppSource, a TimeServerType outside these five cases leaves TimeServerTypeDesc
        ' unset.
        Select Case TimeServerType
            Case TimeServerTypes.Global
                TimeServerTypeDesc = "Global"
            Case TimeServerTypes.UserDefined
                TimeServerTypeDesc = "User Defined"
            Case TimeServerTypes.LAN_ADDC
                TimeServerTypeDesc = "Local Area Acitve Directory Domain Controller"
            Case TimeServerTypes.WAN_ADDC
                TimeServerTypeDesc = "Wide Area Acitve Directory Domain Controller"
            Case TimeServerTypes.NO_SYNC
                TimeServerTypeDesc = "No Time Server Sync"
        End Select

    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub Dispose(ByVal disposing As Boolean)
        ' Any exception raised during cleanup is swallowed, so Dispose never throws to its caller.
        Try
            If Not _disposed Then
                ' Detaches the Exited handler before closing the process, so no sync event is
                ' raised after disposal.
                DisposeW32TimeProcess()
                ' Only drops the reference to the listener. The listener itself is neither closed
                ' nor disposed, so the code that passed it in still owns it.
                SetLogToNull()
            End If
            _disposed = True
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Applies the time-source settings for TimeServerType. Domain controller types go through
    ''' w32tm with domhier, and Global and UserDefined write registry values. NO_SYNC and any other
    ''' value change nothing and skip the restart. A missing registry key is logged and ends the
    ''' method early, while a failure writing NtpServer or restarting the service is rethrown.
    ''' </summary>
    Public Sub ConfigTimeServerRegistry()
        LnLog("ConfigTimeServerRegistry...")

        ' Decides whether W32Time is restarted at the end. It is True whenever either branch runs
        ' through, because the domain branch sets it first and the NTP branch rewrites NtpServer
        ' unconditionally. It only stays False for types that reach neither branch.
        Dim isRestartW32Time As Boolean = False
        Dim regKey As RegistryKey

        ' Standard output is read to the end before WaitForExit, so the child cannot stall on a
        ' full pipe. A nonzero exit code is only logged, not thrown, and the service restart still
        ' follows.
        If TimeServerType = TimeServerTypes.WAN_ADDC OrElse TimeServerType = TimeServerTypes.LAN_ADDC Then
            isRestartW32Time = True
            Dim p As Process = New Process()
            p.StartInfo.CreateNoWindow = True
            p.StartInfo.UseShellExecute = False
            p.StartInfo.RedirectStandardOutput = True
            p.StartInfo.FileName = "w32tm"
            p.StartInfo.Arguments = " /config /syncfromflags:domhier /update"
            p.Start()
            Dim output As StreamReader = p.StandardOutput
            Log(output.ReadToEnd())
            p.WaitForExit()

            ' Read before Dispose, because the exit code cannot be queried once the Process object
            ' is released.
            Dim exitCode As Integer = p.ExitCode
            p.Dispose()

            If exitCode <> 0 Then
                Log("Exit Code of running w32tm /config /syncfromflags:domhier /update = " & exitCode)
            Else
                Log("Successfully configured local time clock to sync with DC time server")
            End If


        ElseIf TimeServerType = TimeServerTypes.Global OrElse TimeServerType = TimeServerTypes.UserDefined Then
            '1.2.1 HKLM\SYSTEM\CurrentControlSet\Services\W32Time\Parameters\Type 'NTP' (REG_SZ)
            regKey = Registry.LocalMachine.OpenSubKey(
            "SYSTEM\CurrentControlSet\Services\W32Time\Parameters",
            RegistryKeyPermissionCheck.ReadWriteSubTree)
            ' Returning here, or at any later missing-key check, leaves the method before the
            ' restart step. Values already written by earlier steps are then not pushed to the
            ' service by this method.
            If IsNothing(regKey) Then
                Log("Could not get subkey - HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\W32Time\Parameters!")
                Return
            End If
            Try
                ' GetValue returns Nothing when Type is absent, so ToUpper throws and the Catch
                ' writes NTP anyway. ToUpper makes the check case-insensitive, so an existing
                ' "ntp" is kept without a rewrite or a restart.
                If Not CType(regKey.GetValue("Type"), String).ToUpper().Equals("NTP") Then
                    regKey.SetValue("Type", "NTP")
                    isRestartW32Time = True
                End If
                Log("Time server type:".PadRight(25) & CType(regKey.GetValue("Type"), String))
            Catch ex As Exception
                ' If this SetValue fails as well, its exception leaves the method once the Finally
                ' has closed the key.
                regKey.SetValue("Type", "NTP")
                Log("Encountered an exception when setting 'Type' registry, value is changed to: " & CType(regKey.GetValue("Type"), String))
                isRestartW32Time = True
            Finally
                If Not IsNothing(regKey) Then
                    regKey.Close()
                End If
            End Try


            '1.2.2 HKLM\SYSTEM\CurrentControlSet\Services\W32Time\Config\AnnounceFlags '5' (REG_DWORD)
            regKey = Registry.LocalMachine.OpenSubKey(
            "SYSTEM\CurrentControlSet\Services\W32Time\Config",
            RegistryKeyPermissionCheck.ReadWriteSubTree)
            If IsNothing(regKey) Then
                Log("Could not get subkey - HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\W32Time\Config!")
                Return
            End If

            Try
                ' An Integer passed to SetValue is stored as REG_DWORD. Reading it back gives a
                ' boxed Integer that converts to the text "5", which is what gets compared. A
                ' missing value again lands in the Catch, which writes 5 and requests a restart.
                If Not CType(regKey.GetValue("AnnounceFlags"), String).Trim().Equals("5") Then
                    regKey.SetValue("AnnounceFlags", 5)
                    isRestartW32Time = True
                End If
                Log("AnnounceFlags:".PadRight(25) & CType(regKey.GetValue("AnnounceFlags"), String))
            Catch ex As Exception
                regKey.SetValue("AnnounceFlags", 5)
                Log("Encountered an exception when setting 'AnnounceFlags' registry, value is changed to: " & CType(regKey.GetValue("AnnounceFlags"), String))
                isRestartW32Time = True
            Finally
                If Not IsNothing(regKey) Then
                    regKey.Close()
                End If
            End Try


            '1.2.3 HKLM\SYSTEM\CurrentControlSet\Services\W32Time\TimeProviders\NtpClient\SpecialPollInterval '900' (REG_DWORD)
            regKey = Registry.LocalMachine.OpenSubKey(
            "SYSTEM\CurrentControlSet\Services\W32Time\TimeProviders\NtpClient",
            RegistryKeyPermissionCheck.ReadWriteSubTree)
            If IsNothing(regKey) Then
                Log("Could not get subkey - HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\W32Time\Config")
                Return
            End If
            Try
                ' Same read-compare-write pattern: only a value whose text is not "900" is
                ' rewritten, so an existing 900 causes no restart by itself.
                If Not CType(regKey.GetValue("SpecialPollInterval"), String).Trim().Equals("900") Then
                    regKey.SetValue("SpecialPollInterval", 900)
                    isRestartW32Time = True
                End If
                Log("SpecialPollInterval:".PadRight(25) & CType(regKey.GetValue("SpecialPollInterval"), String))
            Catch ex As Exception
                regKey.SetValue("SpecialPollInterval", 900)
                Log("Encountered an exception when setting 'SpecialPollInterval' registry, value is changed to:  " & CType(regKey.GetValue("SpecialPollInterval"), String))
                isRestartW32Time = True
            Finally
                If Not IsNothing(regKey) Then
                    regKey.Close()
                End If
            End Try

            '1.2.5 HKLM\SYSTEM\CurrentControlSet\Services\W32Time\TimeProviders\NtpServer\Enabled '1' (REG_DWORD)
            regKey = Registry.LocalMachine.OpenSubKey(
            "SYSTEM\CurrentControlSet\Services\W32Time\TimeProviders\NtpServer",
            RegistryKeyPermissionCheck.ReadWriteSubTree)
            If IsNothing(regKey) Then
                Log("Could not get subkey - HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\W32Time\TimeProviders\NtpServer")
                Return
            End If
            Try
                ' Enables the local NTP server provider with the same pattern, leaving a stored 1
                ' as it is.
                If Not CType(regKey.GetValue("Enabled"), String).Trim().Equals("1") Then
                    regKey.SetValue("Enabled", 1)
                    isRestartW32Time = True
                End If
                Log("NTPServer Enabled:".PadRight(25) & CType(regKey.GetValue("Enabled"), String))
            Catch ex As Exception
                regKey.SetValue("Enabled", 1)
                Log("Encountered an exception when setting NTPServer Enabled registry, value is changed to: " & CType(regKey.GetValue("Enabled"), String))
                isRestartW32Time = True
            Finally
                If Not IsNothing(regKey) Then
                    regKey.Close()
                End If
            End Try

            '1.2.4 HKLM\SYSTEM\CurrentControlSet\Services\W32Time\Parameters\NtpServer (REG_SZ)

            Try
                ' Unlike the earlier steps, a missing key here throws instead of returning. The
                ' Catch below also catches that exception and rethrows it wrapped, so callers see
                ' one exception whose message ends with the inner message.
                regKey = Registry.LocalMachine.OpenSubKey(
                "SYSTEM\CurrentControlSet\Services\W32Time\Parameters",
                RegistryKeyPermissionCheck.ReadWriteSubTree)
                If IsNothing(regKey) Then
                    Throw New Exception("Could not get subkey: HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\W32Time\Parameters")
                End If

                Dim currentNtpServer As String = CType(regKey.GetValue("NtpServer"), String)
                ' Replace with the new settings
                regKey.SetValue("NtpServer", TimeServerAddress)
                ' NtpServer is overwritten even when it already equals TimeServerAddress, so this
                ' branch always requests a restart. A Nothing TimeServerAddress makes SetValue
                ' throw, and that failure surfaces through the wrapped exception.
                isRestartW32Time = True

                Log("NtpServer source:".PadRight(25) & CType(regKey.GetValue("NtpServer"), String))

            Catch ex As Exception
                Throw New Exception("Could not set registry value: HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\W32Time\Parameters\NtpServer." & vbCrLf + "Please ensure that your user account is authorized to modify registry values." & vbCrLf + ex.Message)
            Finally
                If Not IsNothing(regKey) Then
                    regKey.Close()
                End If
            End Try
            If Not IsNothing(regKey) Then
                regKey.Close()
            End If

            '1.2.6 HKLM\SYSTEM\CurrentControlSet\Services\W32Time\Config\MaxNegPhaseCorrection, MaxPosPhaseCorrection 'FFFFFFFF' (DWORD)
            regKey = Registry.LocalMachine.OpenSubKey(
            "SYSTEM\CurrentControlSet\Services\W32Time\Config",
            RegistryKeyPermissionCheck.ReadWriteSubTree)

            If IsNothing(regKey) Then
                Log("Could not get subkey - HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\W32Time\Config")
                Return
            End If
            Try
                ' Without a type suffix, &HFFFFFFFF is the Integer -1, which SetValue stores as
                ' the DWORD 0xFFFFFFFF. Both values are written unconditionally, and a failure
                ' here is only logged and does not prevent the restart.
                regKey.SetValue("MaxNegPhaseCorrection", &HFFFFFFFF)
                regKey.SetValue("MaxPosPhaseCorrection", &HFFFFFFFF)
                isRestartW32Time = True
            Catch ex As Exception
                Log("Encountered an exception in time correction settings." + vbCrLf + ex.ToString())
            Finally
                If Not IsNothing(regKey) Then
                    regKey.Close()
                End If
            End Try
        End If

        'If the settings have been changed and it needs to be reflected to the w32tm service
        If isRestartW32Time Then

            ' "." addresses the local machine, and Refresh loads the current status before it is
            ' tested.
            Dim sc As New ServiceController()
            sc.MachineName = "."
            sc.ServiceName = "W32Time"
            sc.Refresh()
            Try
                If sc.Status = ServiceControllerStatus.Running Then
                    Log("Windows Time Service is running.")
                    sc.Stop()
                    ' WaitForStatus is called without a timeout, so the method blocks until the
                    ' service actually reaches Stopped, and later Running.
                    sc.WaitForStatus(ServiceControllerStatus.Stopped)
                    Log("Windows Time Service is stopped.")
                End If

                sc.Start()
                sc.WaitForStatus(ServiceControllerStatus.Running)
                Log("Windows Time Service is started.")

            Catch ex As Exception
                Log("Occured an exception when restarting w32tm service! " & vbCrLf & ex.ToString())
                ' The Finally still logs that the registry is configured, even when the restart
                ' failed and this rethrow propagates.
                Throw
            Finally
                Log("Windows Time Service registry is configured.")
            End Try
        End If

        LogLn("ConfigTimeServerRegistry DONE.")
    End Sub


    ''' <summary>
    ''' Runs two w32tm commands one after the other, each waited on: /config /update first, then
    ''' /resync /rediscover. Only the second process has the Exited handler, so only the resync
    ''' outcome reaches _w32TMSyncExitEvent. That second process stays in _wtsSyncProcess after this
    ''' method returns.
    ''' </summary>
    Public Sub StartSyncLocalClockWithTimeServer()
        LnLog("StartSyncLocalClockWithTimeServer...")
        Log("Time server: " & TimeServerTypeDesc)

        _wtsSyncProcess = New Process()
        _wtsSyncProcess.EnableRaisingEvents = True
        Dim startInfo As New ProcessStartInfo()
        startInfo.CreateNoWindow = True
        startInfo.UseShellExecute = False
        startInfo.RedirectStandardOutput = True
        startInfo.FileName = "w32tm"
        startInfo.Arguments = " /config /update"
        _wtsSyncProcess.StartInfo = startInfo
        _wtsSyncProcess.Start()
        _wtsSyncProcess.WaitForExit()
        ' Releases the first process before the field is replaced.
        DisposeW32TimeProcess()

        Log("/config /update is done.")


        _wtsSyncProcess = New Process()
        _wtsSyncProcess.EnableRaisingEvents = True
        ' The same ProcessStartInfo is reused, so the second run keeps output redirection, which
        ' WTS32tmExited needs in order to read the command's output.
        startInfo.Arguments = " /resync /rediscover"
        _wtsSyncProcess.StartInfo = startInfo

        AddHandler _wtsSyncProcess.Exited, AddressOf WTS32tmExited

        _wtsSyncProcess.Start()
        _wtsSyncProcess.WaitForExit()
        LogLn("StartSyncLocalClockWithTimeServer DONE.")
    End Sub

    Public Sub StopSyncLocalClockWithTimeServer()
        LnLog("StopSyncLocalClockWithTimeServer...")

        ' The field is never cleared after disposal, so this test passes whenever a sync has been
        ' started on this instance. That includes after an earlier stop or after a resync that has
        ' already finished.
        If Not IsNothing(_wtsSyncProcess) Then
            Log("Me._wtsSyncProcess is not nothing. " & _wtsSyncProcess.ProcessName)

            'Remove the handler to not show the message box "There is no process sync is started"
            Log("Windows Time Service event handler is removed")

            RemoveHandler _wtsSyncProcess.Exited, AddressOf WTS32tmExited

            ' Killing the process
            _wtsSyncProcess.Kill()
            Log("Windows Time Service sync process is killed")
            DisposeW32TimeProcess()
        Else
            Log("Me._wtsSyncProcess is nothing.")
        End If

        LogLn("StopSyncLocalClockWithTimeServer DONE.")
    End Sub

    ''' <summary>
    ''' Builds a new instance from the same four settings, so the descriptions are recomputed. It
    ''' shares the log listener but not the child process or the event's subscribers.
    ''' </summary>
    Public Function Clone() As CV247TimeServer
        Return New CV247TimeServer(AppSource, TimeServerType, TimeServerAddress, LogFile)
    End Function

    Public Sub SetLogToNull()
        Try
            If Not IsNothing(LogFile) Then
                LogFile = Nothing
            End If
        Catch e As Exception
        End Try
    End Sub

#End Region

#Region "Class Utility Functions"
    ''' <summary>
    ''' Reads the configured NtpServer string. It returns Nothing if the value is absent and throws
    ''' if the Parameters key cannot be opened; the Finally closes the key in both cases.
    ''' </summary>
    Public Function GetWTSNTPServerAddress() As String
        Dim regKey As RegistryKey = Nothing
        Dim ntpServer As String = String.Empty
        Try
            regKey = Registry.LocalMachine.OpenSubKey(
            "SYSTEM\CurrentControlSet\Services\W32Time\Parameters",
            RegistryKeyPermissionCheck.ReadWriteSubTree)
            If IsNothing(regKey) Then
                Throw New Exception("Could not get subkey: HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\W32Time\Parameters")
            End If

            ntpServer = CType(regKey.GetValue("NtpServer"), String)

            Log("NtpServer source: " & CType(regKey.GetValue("NtpServer"), String))

        Finally
            If Not IsNothing(regKey) Then
                regKey.Close()
            End If
        End Try
        Return ntpServer
    End Function

    ''' <summary>
    ''' Trims the name and compares it case-insensitively against two fixed host names. For example,
    ''' " NTP.WAN-ONE.EXAMPLE " gives True, and Nothing gives False without throwing.
    ''' </summary>
    Public Function IsWANADDC(ByVal dnsName As String) As Boolean
        If IsNothing(dnsName) Then
            Return False
        Else
            Return ((String.Compare(dnsName.Trim(), "ntp.wan-one.example", True) = 0) OrElse (String.Compare(dnsName.Trim(), "ntp.wan-two.example", True) = 0))
        End If
    End Function
#End Region

#Region "Class Logging Operations"
    ''' <summary>
    ''' Writes one timestamped line and flushes at once, so each entry reaches the listener's output
    ''' before the next step runs. Write errors are swallowed so that logging never interrupts
    ''' configuration.
    ''' </summary>
    Private Sub Log(ByVal msg As String)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(LogFile) AndAlso Not IsNothing(msg) Then
                    LogFile.WriteLine(CV247Utility.Instance.NowTimeString & msg)
                    LogFile.Flush()
                End If
            Catch e As Exception
                ' Don't bother, probably not an actual problem.
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same as Log but with a blank line in front, used where a method starts.
    ''' </summary>
    Private Sub LnLog(ByVal msg As String)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(LogFile) AndAlso Not IsNothing(msg) Then
                    LogFile.WriteLine(vbCrLf & CV247Utility.Instance.NowTimeString & msg)
                    LogFile.Flush()
                End If
            Catch e As Exception
                ' Don't bother, probably not an actual problem.
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same as Log but with a blank line after, used where a method finishes.
    ''' </summary>
    Private Sub LogLn(ByVal msg As String)
        SyncLock _logSyncLockObj
            Try
                If Not IsNothing(LogFile) AndAlso Not IsNothing(msg) Then
                    LogFile.WriteLine(CV247Utility.Instance.NowTimeString & msg & vbCrLf)
                    LogFile.Flush()
                End If
            Catch e As Exception
                ' Don't bother, probably not an actual problem.
            End Try
        End SyncLock
    End Sub
#End Region

#Region "Class Event Handles"
#Region "Windows Time Service event handle functions"

    ''' <summary>
    ''' Turns the resync process's exit into the event payload. Success needs both exit code 0 and
    ''' the phrase "The command completed successfully" in the output, so exit code 0 with any other
    ''' output still produces the failure message. Any exception, including one from reading the
    ''' output, is logged and the event is then not raised.
    ''' </summary>
    Private Sub WTS32tmExited(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim w32Proc As Process = DirectCast(sender, Process)
            Dim exitCode As Integer = w32Proc.ExitCode

            Log(vbCrLf + "[" + CV247Utility.Instance.ToLongTimeShortDateString(w32Proc.ExitTime) + "] Exit Windows Time Service process. Exit code = " & w32Proc.ExitCode.ToString())
            ' This read only works because the start info redirected standard output. The process
            ' has already exited, so the stream holds everything the command printed.
            Dim msg As String = w32Proc.StandardOutput.ReadToEnd()
            Log("Message: " + msg)
            Dim rtMsg As String = String.Empty

            If Not exitCode = 0 Then
                rtMsg = _appSrcDesc & " could not synchronize with " + TimeServerTypeDesc + " Time Server at (" + TimeServerAddress + ")." + vbCrLf + vbCrLf + "Please check if port 123 is being blocked by your firewall or proxy server." + vbCrLf + vbCrLf + "Error: " + msg
            Else
                If msg.IndexOf("The command completed successfully") = -1 Then
                    rtMsg = _appSrcDesc & " could not synchronize with " + TimeServerTypeDesc + " Time Server at (" + TimeServerAddress + ")." + vbCrLf + vbCrLf + "Please check if port 123 is being blocked by your firewall or proxy server." + vbCrLf + vbCrLf + "Error: " + msg
                Else
                    rtMsg = _appSrcDesc & " successfully synchronizes with " + TimeServerTypeDesc + " Time Server at (" + TimeServerAddress + ")." + vbCrLf + vbCrLf + "Message: " + msg
                End If
            End If
            ' ExitCodes
            ' 0 - OK
            ' 1006 - Time server not submit and have not stratum one time source
            ' 5 - Access denied
            RaiseEvent _w32TMSyncExitEvent(exitCode, rtMsg)
        Catch ex As Exception
            Log(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Removes the handler before Close and Dispose, so no event can be raised for this process
    ''' afterwards. The field keeps pointing at the disposed object.
    ''' </summary>
    Private Sub DisposeW32TimeProcess()
        If Not IsNothing(_wtsSyncProcess) Then
            RemoveHandler _wtsSyncProcess.Exited, AddressOf WTS32tmExited
            _wtsSyncProcess.Close()
            _wtsSyncProcess.Dispose()
        End If
    End Sub
#End Region

#End Region
End Class
#End Region
End Namespace
