' Reads and writes backup settings as key=value lines in a text file beside the running
' executable. A machine-wide named mutex guards both directions so separate processes don't read a
' half-written file. LoadConfiguration fills this instance's properties from the file, and
' SaveConfiguration overwrites the file from them in a fixed key order. Both get the mutex from
' GetGlobalMutex, wait up to five seconds, and release it only when the wait succeeded.
' CvBackupEventArgs carries one message string for events.
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading
Imports ElvaRiaPackageUtil.Log

Public Class CvBackupConfiguration
    ''' <summary>
    ''' The "Global\" prefix puts the named mutex in the machine-wide namespace, so processes in
    ''' every session share the one lock.
    ''' </summary>
    Private Const GLOBAL_MUTEX_ID As String = "Global\{917A5C07-B478-4642-BF8B-9601FCCE404A}"
    ''' <summary>
    ''' Milliseconds passed to WaitOne by both load and save.
    ''' </summary>
    Private Const ACQUIRE_MUTEX_TIMEOUT As Integer = 5000

    Private Const CONFIGURATION_FILE_NAME = "backupconfig.ini"

    Public Property IsScheduled As Boolean = False

    Public Property TargetDirPath As String = String.Empty

    Public Property ScheduleFrequency As String = String.Empty

    ''' <summary>
    ''' Raw schedule text, saved back unchanged. ScheduleTime holds only its parsed form and is
    ''' never written.
    ''' </summary>
    Public Property ScheduleTimeString As String

    ''' <summary>
    ''' A Date set to Nothing is Date.MinValue. SaveConfiguration compares LastCompleteTime against
    ''' it to decide whether to write that key.
    ''' </summary>
    Public Property ScheduleTime As Date = Nothing

    Public Property LastCompleteTime As Date = Nothing

    Public Shared Function GetConfigurationFilePath() As String
        Dim filePath As String = System.Windows.Forms.Application.ExecutablePath
        Dim fileInfo As New System.IO.FileInfo(filePath)

        ' The file sits in the directory of the executable, not in the working directory.
        Return System.IO.Path.Combine(fileInfo.DirectoryName, CONFIGURATION_FILE_NAME)
    End Function

    Public Shared Function DoesConfigurationFileExist() As Boolean
        Dim configPath As String = GetConfigurationFilePath()
        If Not String.IsNullOrEmpty(configPath) AndAlso IO.File.Exists(configPath) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub LoadConfiguration()
        Dim configurationFilePath As String = Nothing

        configurationFilePath = GetConfigurationFilePath()
        ' A missing file throws instead of leaving defaults; callers can test
        ' DoesConfigurationFileExist first.
        If IO.File.Exists(configurationFilePath) Then
            Using globalMutex As Mutex = GetGlobalMutex()
                Dim hasAcquiredGlobalMutex As Boolean = False
                Try
                    ' A timed-out wait throws here, and the Catch below logs it, so the load
                    ' returns quietly with the properties unchanged.
                    hasAcquiredGlobalMutex = globalMutex.WaitOne(ACQUIRE_MUTEX_TIMEOUT)
                    If Not hasAcquiredGlobalMutex Then
                        Throw New TimeoutException("Timed out waiting for the configuration lock.")
                    End If

                    Using cfgStreamReader As StreamReader = New StreamReader(configurationFilePath)
                        Dim currentLine As String
                        Dim keyValuePair() As String
                        Dim key As String

                        Do
                            ' Exit Do at end of file is what ends the loop; the Loop Until test
                            ' only repeats it.
                            currentLine = cfgStreamReader.ReadLine
                            If currentLine Is Nothing Then
                                Exit Do
                            End If

                            Try
                                ' Splitting into at most two pieces keeps any '=' in the value,
                                ' e.g. "TargetPath=C:\a=b" gives "C:\a=b".
                                keyValuePair = currentLine.Split(New Char() {"="}, 2)
                                ' A line with no '=' gives a one-element array. A known key then
                                ' fails on index 1 inside its own Try and keeps its old value.
                                ' Unknown keys and blank lines match no Case and are skipped.
                                key = keyValuePair(0).Trim()
                                Select Case key
                                    Case "TargetPath"
                                        Try
                                            Me.TargetDirPath = keyValuePair(1).Trim
                                        Catch ex As Exception
                                            '' invalid configuration entry
                                        End Try
                                    Case "Schedule"
                                        Try
                                            ' Reads the "True" or "False" text that
                                            ' SaveConfiguration writes. Unconvertible text throws
                                            ' and leaves IsScheduled as it was.
                                            Me.IsScheduled = CType(keyValuePair(1).Trim, Boolean)
                                        Catch ex As Exception
                                            '' invalid configuration entry
                                        End Try
                                    Case "ScheduleFrequency"
                                        Try
                                            Me.ScheduleFrequency = keyValuePair(1).Trim
                                        Catch ex As Exception
                                            '' invalid configuration entry
                                        End Try
                                    Case "ScheduleTime"
                                        Try
                                            Me.ScheduleTimeString = keyValuePair(1).Trim
                                            ' An empty value clears ScheduleTimeString but leaves
                                            ' ScheduleTime at its previous value.
                                            If Not String.IsNullOrEmpty(Me.ScheduleTimeString) Then
                                                Me.ScheduleTime = Date.Parse(Me.ScheduleTimeString)
                                            End If
                                        Catch ex As Exception
                                            '' invalid configuration entry
                                        End Try
                                    Case "BackupLastCompleted"
                                        Try
                                            ' Date.Parse reads back the ToString text written by
                                            ' SaveConfiguration, so the round trip relies on both
                                            ' running under the same culture settings.
                                            Me.LastCompleteTime = Date.Parse(keyValuePair(1).Trim)
                                        Catch ex As Exception
                                        End Try
                                End Select
                            Catch ex As Exception
                                '' log error
                                LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{274475C1-D189-4E83-8C49-EEA8E8512638}")
                            End Try
                        Loop Until currentLine Is Nothing
                    End Using
                Catch ex As Exception
                    LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{757C3B63-BBFE-4985-AB2D-9D8565767FD8}")
                Finally
                    ' ReleaseMutex throws when the thread doesn't own the mutex, so release
                    ' happens only after a successful wait.
                    If hasAcquiredGlobalMutex Then
                        globalMutex.ReleaseMutex()
                    End If
                End Try
            End Using
        Else
            Throw New System.IO.FileNotFoundException(String.Format("Cannot find configuraiton file: {0}", configurationFilePath))
        End If
    End Sub

    Public Sub SaveConfiguration()
        Try
            Using globalMutex As Mutex = GetGlobalMutex()
                Dim hasAcquiredGlobalMutex As Boolean = False
                Try
                    hasAcquiredGlobalMutex = globalMutex.WaitOne(ACQUIRE_MUTEX_TIMEOUT)
                    If Not hasAcquiredGlobalMutex Then
                        Throw New TimeoutException("Timed out waiting for the configuration lock.")
                    End If
                    ' False means overwrite, so after a save the file holds only the lines written
                    ' below.
                    Using cfgStreamWriter As StreamWriter = New StreamWriter(GetConfigurationFilePath(), False)
                        cfgStreamWriter.WriteLine("TargetPath=" & Me.TargetDirPath)
                        ' Concatenating a Boolean yields "True" or "False", which
                        ' LoadConfiguration's CType accepts.
                        cfgStreamWriter.WriteLine("Schedule=" & Me.IsScheduled)
                        cfgStreamWriter.WriteLine("ScheduleFrequency=" & Me.ScheduleFrequency)
                        cfgStreamWriter.WriteLine("ScheduleTime=" & Me.ScheduleTimeString)
                        ' The key is left out while the value is still Date.MinValue, so a later
                        ' load leaves LastCompleteTime at its default too.
                        If Me.LastCompleteTime <> Nothing Then
                            cfgStreamWriter.WriteLine("BackupLastCompleted=" & Me.LastCompleteTime.ToString())
                        End If
                    End Using
                Catch ex As Exception
                    ' Timeouts and write errors are logged and swallowed, so the caller can't tell
                    ' whether the save happened.
                    LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{CC3D6526-3423-4DF8-9B91-6D26CFD3B29E}")
                Finally
                    If hasAcquiredGlobalMutex Then
                        globalMutex.ReleaseMutex()
                    End If
                End Try
            End Using
        Catch ex As Exception
            ' Reached only for failures outside the inner Try, such as creating the mutex or
            ' setting its access control in GetGlobalMutex.
            Console.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Shared Function GetGlobalMutex() As Mutex
        ' initiallyOwned False means creating or opening the mutex takes no ownership; callers
        ' must WaitOne. Each call returns a new handle that the caller disposes.
        Dim newMutex As Mutex = New Mutex(False, GLOBAL_MUTEX_ID)

        '' set the everyone to have a full control access to the mutex
        Dim allowEveryoneRule As MutexAccessRule = New MutexAccessRule(New System.Security.Principal.SecurityIdentifier(WellKnownSidType.WorldSid, Nothing), MutexRights.FullControl, AccessControlType.Allow)
        Dim mutexSecurity As New MutexSecurity
        mutexSecurity.AddAccessRule(allowEveryoneRule)
        ' Granting the world SID full control lets processes under other accounts open and wait on
        ' the same mutex. The rule is applied only on Win32NT platforms.
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then newMutex.SetAccessControl(mutexSecurity)

        Return newMutex
    End Function
End Class

Public Class CvBackupEventArgs
    Inherits EventArgs

    Public Property Message As String = String.Empty

    Public Sub New()
    End Sub

    Public Sub New(ByVal msg As String)
        ' Chains to the parameterless constructor before setting Message.
        Me.New()
        Me.Message = msg
    End Sub
End Class
