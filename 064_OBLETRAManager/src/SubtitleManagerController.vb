' Finds an external subtitle editor executable, tracks whether it is enabled, and starts and stops
' instances of it. The constructor runs Initialize, which tries the registry key first, then a
' fixed file name beside the entry assembly, then a scan of the startup folder's executables for a
' matching assembly GUID. The first lookup that succeeds fills blExist, blEnabled and
' strEditorFilePath, and every StartProcess overload launches from that path. The file-ID and
' checksum overloads add their processes to cntLstEditorProce, where StopProcesses kills them and
' Dispose releases them; the four-argument overload keeps its process in m_subtitleEditor for
' callers to read. Errors are caught inside each method and passed to RecordMessage instead of
' propagating.
Imports System.IO
Imports CaptureAndConvert.Utilities
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Reflection
Imports System.Runtime.InteropServices


Friend Class SubtitleManagerController : Implements IDisposable

#Region "Define variables"
    ''' <summary>
    ''' Registry key under HKEY_LOCAL_MACHINE. GetEditorFilePathFromRegistry and
    ''' EditorEnabledInRegistry read it, and SetEditorFileEnableStatus creates it if needed before
    ''' writing to it.
    ''' </summary>
    Private Const EDITOR_REG_KEY_NAME As String = "SOFTWARE\ElvaRia\ElvaRia Subtitle"
    Private Const EDITOR_REG_PATH As String = "Path"
    Private Const EDITOR_REG_ENABLED As String = "Enabled"
    ''' <summary>
    ''' File name that GetEditorFilePathFromDefault joins to the entry assembly's folder.
    ''' </summary>
    Private Const DEFAULT_EXE_NAME As String = "ElvaRia Subtitle Creator.exe"
    ''' <summary>
    ''' Compared as a string with the GuidAttribute value of each startup-folder executable in
    ''' GetEditorFilePathFromGuid.
    ''' </summary>
    Private Const DEFAULT_ASSEMBLY_GUID As String = "e8abdd0d-59a3-40e5-bcab-5e33af4144d2"

    ''' <summary>
    ''' Set together with strEditorFilePath by the Initialize lookups. blExist can be True while
    ''' blEnabled stays False when the registry marks the editor disabled.
    ''' </summary>
    Private blExist As Boolean = False
    Private blEnabled As Boolean = False
    ''' <summary>
    ''' Stays empty when no lookup succeeds. The first two StartProcess overloads then do nothing.
    ''' </summary>
    Private strEditorFilePath As String = String.Empty
    ''' <summary>
    ''' Holds only the processes launched by the file-ID and checksum overloads. StopProcesses and
    ''' Dispose both drain it.
    ''' </summary>
    Private cntLstEditorProce As New ArrayList
    ''' <summary>
    ''' The editor process
    ''' </summary>
    Private m_subtitleEditor As Process
    ''' <summary>
    ''' Gets the editor process.
    ''' </summary>
    ''' <value>A <see cref="Process"/> instance which represents the editor process.</value>
    Public ReadOnly Property SubtitleEditorProcess() As Process
        Get
            ' Is Nothing until the four-argument StartProcess succeeds. Dispose sets it back to
            ' Nothing.
            Return Me.m_subtitleEditor
        End Get
    End Property

#End Region

#Region "Define events"
    ''' <summary>
    ''' Raised by Check247ManagerOperatingSystemRequirements with the rejection text as e.
    ''' </summary>
    Friend Event OsNotSupports(ByVal sender As Object, ByVal e As Object)
    ''' <summary>
    ''' Raised by DotNet35IsInstalled with its message text as e.
    ''' </summary>
    Friend Event FrameworkNotSupports(ByVal sender As Object, ByVal e As Object)
#End Region

#Region "Define Properties"
    Friend ReadOnly Property EnvironmentSuitable() As Boolean
        Get
            ' The operating-system check runs again on every read, so each read on an unsupported
            ' system can show the message box and raise OsNotSupports again.
            Return Me.EnvironmentIsSuitable
        End Get
    End Property

    Friend ReadOnly Property Exist() As Boolean
        Get
            Return Me.blExist
        End Get
    End Property

    Friend Property Enabled() As Boolean
        Get
            Return Me.blEnabled
        End Get
        Set(ByVal value As Boolean)
            ' The registry value is written and blEnabled is updated, so the getter reflects this
            ' assignment.
            SetEditorFileEnableStatus(value)
            ' blEnabled is updated even when the registry write fails, because
            ' SetEditorFileEnableStatus records the error without throwing.
            Me.blEnabled = value
        End Set
    End Property
#End Region

#Region "Constructor and destructor"
    Public Sub New()
        Initialize()
    End Sub

#Region "IDisposable Support"
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Releases the tracked process handles. Process.Dispose does not end the process, so any
        ' editors still running keep running after disposal.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Processes that StopProcesses could not remove are still in the list and are released
            ' here.
            For Each lpProceEditor As Process In Me.cntLstEditorProce
                lpProceEditor.Dispose()
            Next
            Me.cntLstEditorProce.Clear()
            If Not (Me.m_subtitleEditor Is Nothing) Then
                Me.m_subtitleEditor.Dispose()
                Me.m_subtitleEditor = Nothing
            End If
        End If
    End Sub
#End Region

#End Region

#Region "Define procedures"
    ''' <summary>
    ''' Lookups run in this order and the first success wins. A registry entry that has Enabled set
    ''' to 0 still leaves blExist and strEditorFilePath set, and the later lookups are then
    ''' skipped so the editor stays disabled.
    ''' </summary>
    Private Sub Initialize()
        Try
            If InitializeFromRegistry() Then
                Return
            End If

            ' An editor found through the registry but disabled there stays disabled.
            If Me.blExist Then
                Return
            End If

            If InitializeFromDefault() Then
                Return
            End If

            If InitializeFromAssembly() Then
                Return
            End If
        Catch lpThreadAbortEx As Threading.ThreadAbortException
            ' Kept out of the general handler below, so a thread abort is passed on rather than
            ' recorded.
            Throw lpThreadAbortEx
        Catch lpEx As Exception
            ' A failure here leaves the fields at whatever the earlier lookups had set, and
            ' construction still completes.
            RecordMessage(lpEx, "Error occurred while initializing subtitle editor controller.", "{75C95D8C-9F29-4acb-9BEA-ECA36A9A853D}")
        End Try
    End Sub

    Private Function InitializeFromRegistry() As Boolean
        Dim lpStrLocation As String = String.Empty

        Try
            lpStrLocation = GetEditorFilePathFromRegistry()
            ' An empty string from the registry lookup means the key or the Path value was
            ' missing, or reading failed.
            If Not (lpStrLocation Is Nothing) AndAlso (lpStrLocation.Length > 0) Then
                If File.Exists(lpStrLocation) Then
                    Me.blExist = True
                    Me.strEditorFilePath = lpStrLocation

                    ' Check whether the program is enabled in the register. Note: ElvaRia 2007 SP2 still does not support asynchronized 
                    ' processing. Therefore, the subtitle editor will only be enabled if 1) the file editor exists and 2) the entry "Enabled"
                    ' in registry is not equal to 0.
                    If EditorEnabledInRegistry() Then
                        Me.blEnabled = True

                        Return True
                    End If
                End If
            End If

            ' If subtitle editor is disabled, do not initialize subtitle editor instance.
            Return False
        Catch lpEx As Exception
            RecordMessage(lpEx, Nothing, "{4D8FA0AA-5000-4905-96BA-F10176A42D8A}")

            Return False
        End Try
    End Function

    Private Function InitializeFromDefault() As Boolean
        Dim lpStrExePath As String = String.Empty

        Try
            ' Get fully qualified name from default directory. If the subtitle editor can be found from default directory,
            ' make the path as the editor exe location. Because the editor cannot be detected from registry, we assume that
            ' binary is already and therefore marked it as "enabled". This is done in order to initialize that subtitle editor 
            ' from setup or by user intervention.
            lpStrExePath = GetEditorFilePathFromDefault()
            ' GetEditorFilePathFromDefault always builds a candidate path when it succeeds, so
            ' File.Exists is the real test here.
            If Not (lpStrExePath Is Nothing) AndAlso (lpStrExePath.Length > 0) Then
                If File.Exists(lpStrExePath) Then
                    Me.blExist = True
                    Me.blEnabled = True
                    Me.strEditorFilePath = lpStrExePath

                    Return True
                End If
            End If

            Return False
        Catch lpEx As Exception
            RecordMessage(lpEx, Nothing, "{222C2100-2CA9-41a4-80A6-15B275368B4C}")

            Return False
        End Try
    End Function

    Private Function InitializeFromAssembly() As Boolean
        Dim lpStrExePath As String = String.Empty

        Try
            ' Try to get file path from assembly GUID.
            lpStrExePath = GetEditorFilePathFromGuid()
            ' An empty string means no startup-folder executable carried the matching GUID.
            If Not (lpStrExePath Is Nothing) AndAlso (lpStrExePath.Length > 0) Then
                If File.Exists(lpStrExePath) Then
                    Me.blExist = True
                    Me.blEnabled = True
                    Me.strEditorFilePath = lpStrExePath

                    Return True
                End If
            End If

            Return False
        Catch lpEx As Exception
            RecordMessage(lpEx, Nothing, "{7B618EC2-51F7-4139-903D-524065CB52BC}")

            Return False
        End Try
    End Function

    Friend Sub StartProcess(ByVal intFileId As Integer)
        Dim lpStrArg As String = String.Empty
        Dim lpProceEditor As Process = Nothing
        Dim lpStartInf As ProcessStartInfo = Nothing

        Try
            ' Without a path, nothing is launched and nothing is recorded.
            If Me.strEditorFilePath.Length > 0 Then
                lpStrArg = "-c {0} "
                ' For file ID 42 the arguments become "-c 42 " with a trailing space.
                lpStrArg = String.Format(lpStrArg, intFileId)

                lpStartInf = New ProcessStartInfo
                lpStartInf.FileName = Me.strEditorFilePath
                lpStartInf.Arguments = lpStrArg
                lpProceEditor = New Process
                lpProceEditor.StartInfo = lpStartInf
                lpProceEditor.Start()

                ' Tracked so that StopProcesses can kill the process later.
                Me.cntLstEditorProce.Add(lpProceEditor)
            End If
        Catch lpThreadAbortEx As Threading.ThreadAbortException
            Throw lpThreadAbortEx
        Catch lpEx As Exception
            RecordMessage(lpEx, "Error occurred while starting up editor process." & vbNewLine & _
                          "File ID: " & intFileId, "{6DC28C40-A80C-446e-B359-9F9182997D8D}")
        End Try
    End Sub

    Friend Sub StartProcess(ByVal clkBaseUrl As String, ByVal clkChapterChecksum As String)
        Dim lpStrArg As String = String.Empty
        Dim lpProceEditor As Process = Nothing
        Dim lpStartInf As ProcessStartInfo = Nothing

        Try
            If Me.strEditorFilePath.Length > 0 Then
                lpStrArg = "-clk ""{0}"" {1} "
                ' The base URL is quoted so it stays a single argument even when it contains
                ' spaces. The checksum is passed unquoted.
                lpStrArg = String.Format(lpStrArg, clkBaseUrl, clkChapterChecksum)

                lpStartInf = New ProcessStartInfo
                lpStartInf.FileName = Me.strEditorFilePath
                lpStartInf.Arguments = lpStrArg
                lpProceEditor = New Process
                lpProceEditor.StartInfo = lpStartInf
                lpProceEditor.Start()

                Me.cntLstEditorProce.Add(lpProceEditor)
            End If
        Catch lpThreadAbortEx As Threading.ThreadAbortException
            Throw lpThreadAbortEx
        Catch lpEx As Exception
            RecordMessage(lpEx, "Error occurred while starting up editor process for working folder video." & vbNewLine & _
                          "Chapter Checksum: " & clkChapterChecksum, "{87EA3A4E-C7D6-4918-BA7F-9ABDF3E316B9}")
        End Try
    End Sub

    ''' <summary>
    ''' Starts the process.
    ''' </summary>
    ''' <param name="fullPathToInputFile">The full path to input file.</param>
    ''' <param name="startSeekingPositon">The start seeking position.</param>
    ''' <param name="fullPathToSubtitleFile">The full path to subtitle file.</param>
    ''' <param name="formHandle">The form handle.</param>
    Friend Sub StartProcess(ByVal fullPathToInputFile As String, ByVal startSeekingPositon As Long, ByVal fullPathToSubtitleFile As String, ByVal formHandle As Long)
        Dim commandLineArgs As String = String.Empty
        Dim subtitleEditorProcess As Process = Nothing
        Dim processStartInfo As ProcessStartInfo = Nothing

        Try
            ' For example, an input of C:\v.avi, position 1500, subtitle file C:\v.srt and handle
            ' 655 produce -f "C:\v.avi" -n "1500" -s "C:\v.srt" -h "655". This overload does not
            ' check for an empty editor path, so a missing path makes Start throw and the error is
            ' recorded below.
            commandLineArgs = String.Format("-f ""{0}"" -n ""{1}"" -s ""{2}"" -h ""{3}""", fullPathToInputFile, startSeekingPositon.ToString, fullPathToSubtitleFile, formHandle)

            processStartInfo = New ProcessStartInfo
            processStartInfo.FileName = Me.strEditorFilePath
            processStartInfo.Arguments = commandLineArgs
            ' Standard output can only be redirected when UseShellExecute is False. Callers can
            ' read the output through SubtitleEditorProcess.StandardOutput.
            processStartInfo.UseShellExecute = False
            processStartInfo.RedirectStandardOutput = True
            subtitleEditorProcess = New Process
            subtitleEditorProcess.StartInfo = processStartInfo
            subtitleEditorProcess.Start()

            ' The process is stored here and not in cntLstEditorProce, so StopProcesses does not
            ' kill it.
            Me.m_subtitleEditor = subtitleEditorProcess
        Catch threadAbortEx As Threading.ThreadAbortException
            Throw threadAbortEx
        Catch ex As Exception
            RecordMessage(ex, "Error occurred while starting up editor process for working folder video." & vbNewLine & _
                          "Input video: " & fullPathToInputFile, "{8D34C622-F513-441E-BFD1-EF9E8A72A043}")
        End Try
    End Sub

    Friend Sub StopProcesses()
        Dim intIdx As Integer = 0

        Try
            ' The index advances only when an item fails. On success the item is removed, so the
            ' next process moves into the same index. Items that fail stay in the list, and
            ' Dispose releases them later.
            Do While intIdx < Me.cntLstEditorProce.Count
                Dim lpProceEditor As Process = Nothing
                Try
                    lpProceEditor = CType(Me.cntLstEditorProce.Item(intIdx), Process)
                    ' A process that has already exited, or whose state cannot be read, is removed
                    ' without calling Kill.
                    If EditorStarted(lpProceEditor) Then
                        lpProceEditor.Kill()
                        ' Waits for the process to exit so it is fully gone before its handle is
                        ' released below.
                        lpProceEditor.WaitForExit()
                    End If
                    Me.cntLstEditorProce.Remove(lpProceEditor)
                    lpProceEditor.Dispose()
                Catch lpThreadAbortEx As Threading.ThreadAbortException
                    Throw lpThreadAbortEx
                Catch lpEx As Exception
                    RecordMessage(lpEx, "Error occurred while stopping process.", "{E3329D20-FD16-4757-985C-8E600E8EFCF1}")
                    intIdx = intIdx + 1
                End Try
            Loop
        Catch lpThreadAbortEx As Threading.ThreadAbortException
            Throw lpThreadAbortEx
        Catch lpEx As Exception
            RecordMessage(lpEx, "Error occurred while stopping processes.", "{640AA3B1-5079-4302-B5A3-4B4F1292810E}")
        End Try
    End Sub

    Private Sub SetEditorFileEnableStatus(ByVal blEnabled As Boolean)
        Dim lpHdlEditorFile As RegistryKey = Nothing

        Try
            ' CreateSubKey needs write access to HKEY_LOCAL_MACHINE. When that access is missing,
            ' the exception goes to the handler below.
            lpHdlEditorFile = Registry.LocalMachine.CreateSubKey(EDITOR_REG_KEY_NAME)
            If Not (lpHdlEditorFile Is Nothing) Then
                If blEnabled Then
                    ' An Integer argument is stored as a DWORD, which EditorEnabledInRegistry
                    ' reads back with CInt.
                    lpHdlEditorFile.SetValue(EDITOR_REG_ENABLED, 1)
                Else
                    lpHdlEditorFile.SetValue(EDITOR_REG_ENABLED, 0)
                End If
            End If
        Catch lpThreadAbortEx As Threading.ThreadAbortException
            Throw lpThreadAbortEx
        Catch lpEx As Exception
            RecordMessage(lpEx, "Error occurred while setting subtitle editor enabled status.", "{F500A8A2-0216-40e9-BF16-2236A089496E}")
        Finally
            If Not (lpHdlEditorFile Is Nothing) Then
                lpHdlEditorFile.Close()
            End If
        End Try
    End Sub

    Private Function EnvironmentIsSuitable() As Boolean
        Dim blResult As Boolean = True

        Try
            'Check Win Server and framework
            If Not Check247ManagerOperatingSystemRequirements() Then
                blResult = False
            End If

            Return blResult
        Catch lpThreadAbortEx As Threading.ThreadAbortException
            Throw lpThreadAbortEx
        Catch lpEx As Exception
            RecordMessage(lpEx, "Error occurred while checking whether environment is suitable or not.", "{B7D1851A-78FF-4e78-88BC-F93F3FA3C28F}")

            Return False
        End Try
    End Function

    Private Function GetEditorFilePathFromRegistry() As String
        Dim strEditorPath As String = String.Empty
        Dim lpHdlEditorFile As RegistryKey = Nothing

        Try
            lpHdlEditorFile = Registry.LocalMachine.OpenSubKey(EDITOR_REG_KEY_NAME, False)
            If Not (lpHdlEditorFile Is Nothing) Then
                ' A missing Path value gives an empty string, which the caller treats as not
                ' found.
                strEditorPath = CStr(lpHdlEditorFile.GetValue(EDITOR_REG_PATH, String.Empty))
                If (strEditorPath.Length > 0) Then
                    ' FullName resolves a relative registry path against the current directory. A
                    ' malformed path throws and is caught below, which returns an empty string.
                    strEditorPath = New FileInfo(strEditorPath).FullName
                End If
            End If

            Return strEditorPath
        Catch lpThreadAbortEx As Threading.ThreadAbortException
            Throw lpThreadAbortEx
        Catch lpEx As Exception
            RecordMessage(lpEx, "Error occurred while getting editor program path.", "{59B7181A-D9BD-4faf-9835-A643F056B77A}")

            Return String.Empty
        Finally
            If Not (lpHdlEditorFile Is Nothing) Then
                lpHdlEditorFile.Close()
            End If
        End Try
    End Function

    Private Function GetEditorFilePathFromDefault() As String
        Dim strPath As String = String.Empty

        Try
            ' Get fully qualified name from default directory. If the subtitle editor can be found from default directory,
            ' make the path as the editor exe location. Because the editor cannot be detected from registry, we assume that
            ' binary is already and therefore marked it as "enabled". This is done in order to initialize that subtitle editor 
            ' from setup or by user intervention.
            Return IO.Path.Combine(IO.Path.GetDirectoryName(Assembly.GetEntryAssembly.Location), DEFAULT_EXE_NAME)
        Catch lpThreadAbortEx As Threading.ThreadAbortException
            Throw lpThreadAbortEx
        Catch lpEx As Exception
            RecordMessage(lpEx, Nothing, "{0431A7CB-5C58-4bb8-B8A2-541E95958090}")
            Return String.Empty
        End Try
    End Function

    Private Function GetEditorFilePathFromGuid() As String
        Dim dbCurrentVersion As Double = 0
        Dim strEditorFilePath As String = String.Empty

        Try

            'Find out the subtile editor's latest version
            Dim folderInfo As New IO.DirectoryInfo(Application.StartupPath)
            ' Only the top level of the startup folder is searched.
            For Each fileItem As FileInfo In folderInfo.GetFiles("*.exe")

                Dim dbVersion As Double = 0
                Dim arrCustomAttributes() As Object = Nothing
                Dim assemblyFile As Assembly = Nothing

                Try
                    ' An executable that is not a .NET assembly makes LoadFile throw. The inner
                    ' handler records it and moves on to the next file.
                    assemblyFile = System.Reflection.Assembly.LoadFile(fileItem.FullName)
                    arrCustomAttributes = assemblyFile.GetCustomAttributes(GetType(GuidAttribute), False)

                    ' Only the first GuidAttribute is compared, and the comparison is
                    ' case-sensitive.
                    If (arrCustomAttributes.Length > 0) AndAlso CType(arrCustomAttributes(0), GuidAttribute).Value = DEFAULT_ASSEMBLY_GUID Then
                        dbVersion = GetVersionNumber(assemblyFile.GetName.Version)

                        ' The comparison uses >= and the starting value is 0, so the first match
                        ' is always accepted. Among matches with equal versions, the file
                        ' enumerated later wins.
                        If dbVersion >= dbCurrentVersion Then
                            strEditorFilePath = fileItem.FullName
                            dbCurrentVersion = dbVersion
                        End If
                    End If

                Catch innerEx As Exception
                    RecordMessage(innerEx, Nothing, "{EC821556-9264-4c32-B09A-617B6B349EB2}")
                End Try
            Next

            Return strEditorFilePath
        Catch lpEx As Exception
            RecordMessage(lpEx, Nothing, "{6AB1071E-27ED-4050-8E98-47C28D0FBAAA}")
            Return String.Empty
        End Try
    End Function

    Private Function EditorEnabledInRegistry() As Boolean
        Dim blEditorEnabled As Boolean = False
        Dim lpHdlEditorFile As RegistryKey = Nothing

        Try
            lpHdlEditorFile = Registry.LocalMachine.OpenSubKey(EDITOR_REG_KEY_NAME, False)
            If Not (lpHdlEditorFile Is Nothing) Then
                ' A missing value defaults to 1 and counts as enabled. A value that cannot be
                ' converted to Integer makes CInt throw, and the handler returns False.
                If CInt(lpHdlEditorFile.GetValue(EDITOR_REG_ENABLED, 1)) > 0 Then
                    blEditorEnabled = True
                End If
            End If

            Return blEditorEnabled
        Catch lpThreadAbortEx As Threading.ThreadAbortException
            Throw lpThreadAbortEx
        Catch lpEx As Exception
            RecordMessage(lpEx, "Error occurred while checking whether subtitle editor is enabled.", "{33572E4C-D21B-4cda-8B4C-9046F4191252}")

            Return False
        Finally
            If Not (lpHdlEditorFile Is Nothing) Then
                lpHdlEditorFile.Close()
            End If
        End Try
    End Function

    Private Function EditorStarted(ByVal lpHdlEditorProc As Process) As Boolean
        Dim blStarted As Boolean = True

        Try
            ' Both a Nothing reference and an exited process count as not started.
            If lpHdlEditorProc Is Nothing Then
                blStarted = False
            Else
                ' HasExited throws for a Process that was never started. The handler then returns
                ' False.
                If lpHdlEditorProc.HasExited Then
                    blStarted = False
                End If
            End If

            Return blStarted
        Catch lpThreadAbortEx As Threading.ThreadAbortException
            Throw lpThreadAbortEx
        Catch lpEx As Exception
            RecordMessage(lpEx, "Error occurred while checking whether or not the program has been started.", "{FF1AE9B4-0E3F-431d-A2EC-A480625C9C1E}")

            Return False
        End Try
    End Function

    Private Function Check247ManagerOperatingSystemRequirements() As Boolean
        Dim blResult As Boolean = True
        Dim strMessage As String = String.Empty
        Dim osDetector As OperatingSystemDetector = Nothing

        Try
            osDetector = New OperatingSystemDetector
            osDetector.QueryForProperties()

            ' Only the first matching branch of this chain is tested. A system that matches none
            ' of them leaves the message empty and passes.
            If osDetector.IsUnknownWindowsVersion Then
                strMessage = " does not support current Windows version."
            ElseIf osDetector.IsWindowsServer2008 Then
                strMessage = " does not support Windows Server 2008."
            ElseIf osDetector.IsWindowsVista Then
                ' Vista passes only with Service Pack 1 or later, and XP only with Service Pack 2
                ' or later.
                If osDetector.ServicePackMajorNumber < 1 Then
                    strMessage = " does not support Windows Vista without Service Pack 1 being installed."
                End If
            ElseIf osDetector.IsWindowsXP Then
                If osDetector.ServicePackMajorNumber < 2 Then
                    strMessage = " does not support Windows XP without Service Pack 2 being installed."
                End If
            ElseIf Not osDetector.IsWindowsServer2003 AndAlso osDetector.IsWindows2000 Then
                strMessage = " does not support Windows 2000."
            End If

            If (strMessage.Length > 0) Then
                ' The message box blocks until it is dismissed, and only then is OsNotSupports
                ' raised.
                MsgBox(strMessage, , "ElvaRia Subtitle Creator")
                RaiseEvent OsNotSupports(Me, strMessage)

                blResult = False
            Else
                blResult = True
            End If

            Return blResult
        Catch lpThreadAbortEx As Threading.ThreadAbortException
            Throw lpThreadAbortEx
        Catch lpEx As Exception
            RecordMessage(lpEx, "Error occurred while Check247ManagerOperatingSystemRequirements.", "{227AE5CF-0897-4c96-8B4A-E7953C40BEA1}")

            Return False
        End Try
    End Function

    Private Function DotNet35IsInstalled() As Boolean
        Dim blInstalled As Boolean = False
        Dim strMessage As String = String.Empty
        Dim lpHdlFrameKey As RegistryKey = Nothing

        Try
            ' The framework counts as installed when this key exists. No version value inside it
            ' is read.
            lpHdlFrameKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\.NETFramework\AssemblyFolders\v3.5", False)
            If lpHdlFrameKey Is Nothing Then
                blInstalled = False
            Else
                blInstalled = True
            End If

            If Not blInstalled Then
                strMessage = ".Net Framework 3.5 installation is not found."
                RaiseEvent FrameworkNotSupports(Me, strMessage)
            End If

            Return blInstalled
        Catch lpThreadAbortEx As Threading.ThreadAbortException
            Throw lpThreadAbortEx
        Catch lpEx As Exception
            RecordMessage(lpEx, "Error occurred while checking if .Net 3.5 is installed.", "{FB7CCF62-DB0C-4a1a-B549-DA5EBC92A82E}")

            Return False
        Finally
            If Not (lpHdlFrameKey Is Nothing) Then
                lpHdlFrameKey.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Each component is weighted by a power of 1000, so higher components dominate when versions
    ''' are compared.
    ''' </summary>
    Private Function GetVersionNumber(ByVal lpHdlVersion As Version) As Double
        Dim dbNum As Double
        Dim dbCnst As Double = 1000

        If lpHdlVersion Is Nothing Then
            Return 0
        Else

            dbNum = lpHdlVersion.Revision + lpHdlVersion.Build * (dbCnst ^ 1) _
                    + lpHdlVersion.Minor * (dbCnst ^ 2) + lpHdlVersion.Major * (dbCnst ^ 3)

            Return dbNum
        End If
    End Function

    ''' <summary>
    ''' Takes the exception, an optional message and a trace code, and works on them only inside
    ''' this method without throwing.
    ''' </summary>
    Private Sub RecordMessage(ByVal lpEx As Exception, ByVal lpMsg As String, ByVal lpTraceCode As String)
        Dim lpMessageBuilder As String = String.Empty

        Try
            ' The text starts with the current local time. The message, trace code and exception
            ' message are then each appended on their own line, but only when that argument is not
            ' Nothing.
            lpMessageBuilder = DateTime.Now.ToString & vbNewLine
            If Not (lpMsg Is Nothing) Then
                lpMessageBuilder = lpMessageBuilder & lpMsg & vbNewLine
            End If

            If Not (lpTraceCode Is Nothing) Then
                lpMessageBuilder = lpMessageBuilder & "Trace Code: " & lpTraceCode & vbNewLine
            End If

            If Not (lpEx Is Nothing) Then
                lpMessageBuilder = lpMessageBuilder & lpEx.Message & vbNewLine
            End If
        Catch lpOtherEx As Exception

        Finally
            lpMessageBuilder = Nothing
        End Try
    End Sub

#End Region

End Class
