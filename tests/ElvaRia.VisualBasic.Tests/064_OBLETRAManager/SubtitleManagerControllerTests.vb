Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports OBLETRA.Manager
Imports Xunit

Namespace OBLETRAManagerTests

    ''' <summary>
    ''' One test's editor setting: an empty HKLM ElvaRia Subtitle key (Mono's registry) and a temp folder, from which
    ''' a test can also run a lookup (its startup folder and its entry assembly's folder).
    ''' </summary>
    Public NotInheritable Class EditorScope
        Implements IDisposable

        Public Const KeyName As String = "SOFTWARE\ElvaRia\ElvaRia Subtitle"
        Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "subtitle_" & Guid.NewGuid().ToString("N"))

        Public Sub New()
            Directory.CreateDirectory(Root)
            Clear()
        End Sub

        Public Sub SetValue(name As String, value As Object)
            Using key = Registry.LocalMachine.CreateSubKey(KeyName)
                key.SetValue(name, value)
            End Using
        End Sub

        Public Function GetValue(name As String) As Object
            Using key = Registry.LocalMachine.CreateSubKey(KeyName)
                Return key.GetValue(name)
            End Using
        End Function

        Public Function GetKind(name As String) As RegistryValueKind
            Using key = Registry.LocalMachine.CreateSubKey(KeyName)
                Return key.GetValueKind(name)
            End Using
        End Function

        ''' <summary>
        ''' Makes a controller in a process started from Root and returns what it found: "Exist|Enabled|editor path".
        ''' </summary>
        Public Function LookUpFromRoot() As String
            Dim args = String.Format("""{0}"" {1} {2}", GetType(EditorScope).Assembly.Location, GetType(EditorScope).FullName, NameOf(ReportLookup))
            Dim info As New ProcessStartInfo(RecordingExe.MakeLauncher(Root), args) With {.UseShellExecute = False, .RedirectStandardError = True}
            info.EnvironmentVariables("MONO_PATH") = AppDomain.CurrentDomain.BaseDirectory
            Using launcher = Process.Start(info)
                Dim errors = launcher.StandardError.ReadToEndAsync()
                Assert.True(launcher.WaitForExit(30000))
                Assert.True(File.Exists(Path.Combine(Root, "lookup.txt")), errors.Result)
            End Using
            Return File.ReadAllText(Path.Combine(Root, "lookup.txt"))
        End Function

        ''' <summary>Run by the launcher: the lookup of a new controller, written to lookup.txt in the startup folder.</summary>
        Public Shared Sub ReportLookup()
            Dim controller As New SubtitleManagerController()
            Dim found = GetType(SubtitleManagerController).GetField("strEditorFilePath", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(controller)
            File.WriteAllText(Path.Combine(Application.StartupPath, "lookup.txt"), String.Join("|", controller.Exist, controller.Enabled, found))
        End Sub

        Friend Shared Function Started(controller As SubtitleManagerController) As List(Of Process)
            Dim list = CType(GetType(SubtitleManagerController).GetField("cntLstEditorProce", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(controller), ArrayList)
            Return list.Cast(Of Process)().ToList()
        End Function

        Private Sub Clear()
            Using key = Registry.LocalMachine.CreateSubKey(KeyName)
                For Each name In key.GetValueNames()
                    key.DeleteValue(name)
                Next
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Clear()
            Directory.Delete(Root, True)
        End Sub
    End Class

    <Collection("ElvaRia registry")>
    Public Class SubtitleManagerControllerTests

        Private Shared Sub Kill(p As Process)
            If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill() : p.WaitForExit(10000)
        End Sub

        <Fact>
        Public Sub RegistryEditorStartsWithArgumentsAndStopKillsTheListedOnes()
            Using scope As New EditorScope()
                Dim editor = RecordingExe.Make(scope.Root, "editor.exe", withEditorGuid:=False)
                scope.SetValue("Path", editor)
                Dim controller As New SubtitleManagerController()
                Assert.True(controller.Exist AndAlso controller.Enabled)

                controller.StartProcess(42)
                Assert.Equal({"-c", "42"}, RecordingExe.RecordedArgs(editor))
                File.Delete(editor & ".args")
                controller.StartProcess("http://127.0.0.1/clk/base", "0A1B")
                Assert.Equal({"-clk", "http://127.0.0.1/clk/base", "0A1B"}, RecordingExe.RecordedArgs(editor))
                File.Delete(editor & ".args")
                controller.StartProcess("/tmp/in put.mp4", 1500, "/tmp/in put.srt", 77)
                Assert.Equal({"-f", "/tmp/in put.mp4", "-n", "1500", "-s", "/tmp/in put.srt", "-h", "77"}, RecordingExe.RecordedArgs(editor))
                Assert.True(controller.SubtitleEditorProcess.StartInfo.RedirectStandardOutput)

                Dim listed = EditorScope.Started(controller).Select(Function(p) p.Id).ToList()
                Assert.Equal(2, listed.Count)
                controller.StopProcesses()

                Assert.Empty(EditorScope.Started(controller))
                Assert.All(listed, Sub(id) Assert.Throws(Of ArgumentException)(Function() Process.GetProcessById(id)))
                Assert.False(controller.SubtitleEditorProcess.HasExited)
                Kill(controller.SubtitleEditorProcess)
            End Using
        End Sub

        <Fact>
        Public Sub ExitedEditorIsDroppedWithoutKill()
            Using scope As New EditorScope()
                Dim editor = RecordingExe.Make(scope.Root, "editor.exe", withEditorGuid:=False)
                scope.SetValue("Path", editor)
                scope.SetValue("Enabled", 1)
                Dim controller As New SubtitleManagerController()
                controller.StartProcess(7)
                Assert.NotNull(RecordingExe.RecordedArgs(editor))
                Kill(EditorScope.Started(controller).Single())

                controller.StopProcesses()

                Assert.Empty(EditorScope.Started(controller))
            End Using
        End Sub

        ''' <summary>Under the test runner the entry assembly is unknown and the startup folder holds no editor.</summary>
        <Fact>
        Public Sub RegistryPathToMissingFileIsIgnoredAndNothingStarts()
            Using scope As New EditorScope()
                scope.SetValue("Path", Path.Combine(scope.Root, "gone.exe"))
                Dim controller As New SubtitleManagerController()

                Assert.False(controller.Exist OrElse controller.Enabled)
                controller.StartProcess(1)
                controller.StartProcess("http://127.0.0.1/clk", "00")
                controller.StartProcess("/tmp/a.mp4", 0, "/tmp/a.srt", 1)
                Assert.Empty(EditorScope.Started(controller))
                Assert.Null(controller.SubtitleEditorProcess)
            End Using
        End Sub

        <Fact>
        Public Sub DisabledRegistryEditorStaysDisabledElseHighestVersionWithEditorGuidWins()
            Using scope As New EditorScope()
                Dim disabled = RecordingExe.Make(scope.Root, "editor.exe")
                scope.SetValue("Path", disabled)
                scope.SetValue("Enabled", 0)
                RecordingExe.Make(scope.Root, "sub_a.exe", New Version(1, 2, 0, 0))
                Dim newest = RecordingExe.Make(scope.Root, "sub_b.exe", New Version(1, 10, 0, 0))
                RecordingExe.Make(scope.Root, "other.exe", New Version(9, 0, 0, 0), withEditorGuid:=False)
                File.WriteAllText(Path.Combine(scope.Root, "native.exe"), "MZ not a managed program")

                Assert.Equal("True|False|" & disabled, scope.LookUpFromRoot())
                scope.SetValue("Path", "")
                File.Delete(Path.Combine(scope.Root, "lookup.txt"))
                Assert.Equal("True|True|" & newest, scope.LookUpFromRoot())
            End Using
        End Sub

        ''' <summary>053's build in the startup folder: found by its GUID under another name, and first by its own name.</summary>
        <Fact>
        Public Sub RealEditorBuildIsFoundByGuidAndFirstByItsDefaultName()
            Using scope As New EditorScope()
                Dim built = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ElvaRia Subtitle Creator.exe")
                Dim renamed = Path.Combine(scope.Root, "subtitle.exe")
                File.Copy(built, renamed)
                Assert.Equal("True|True|" & renamed, scope.LookUpFromRoot())

                Dim beside = Path.Combine(scope.Root, "ElvaRia Subtitle Creator.exe")
                File.Copy(built, beside)
                File.Delete(Path.Combine(scope.Root, "lookup.txt"))
                Assert.Equal("True|True|" & beside, scope.LookUpFromRoot())
            End Using
        End Sub

        <Fact>
        Public Sub EnabledSetterWritesDwordAndGetterFollowsIt()
            Using scope As New EditorScope()
                Dim controller As New SubtitleManagerController()

                controller.Enabled = True
                Assert.Equal({CObj(1), CObj(RegistryValueKind.DWord)}, {scope.GetValue("Enabled"), CObj(scope.GetKind("Enabled"))})
                Assert.True(controller.Enabled)
                controller.Enabled = False
                Assert.Equal(0, scope.GetValue("Enabled"))
                Assert.False(controller.Enabled)
            End Using
        End Sub

        ''' <summary>
        ''' Mono reports a Unix platform, which the detector calls an unknown Windows version: the box is shown (and
        ''' answered here), OsNotSupports is raised and the environment is not suitable.
        ''' </summary>
        <Fact>
        Public Sub UnknownWindowsVersionIsNotSuitable()
            Using scope As New EditorScope(), timer As New Timer() With {.Interval = 50}
                Dim texts As New List(Of String)
                AddHandler timer.Tick, Sub()
                                           For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible).ToList()
                                               texts.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                               box.DialogResult = DialogResult.OK
                                           Next
                                       End Sub
                timer.Start()
                Dim controller As New SubtitleManagerController()
                Dim raised As Object = Nothing
                AddHandler controller.OsNotSupports, Sub(s, e) raised = e

                Assert.False(controller.EnvironmentSuitable)

                Assert.Equal({" does not support current Windows version."}, texts)
                Assert.Equal(" does not support current Windows version.", raised)
            End Using
        End Sub

    End Class

End Namespace
