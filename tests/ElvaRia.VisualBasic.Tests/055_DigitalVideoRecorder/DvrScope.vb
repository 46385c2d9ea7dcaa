Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports DigitalVideoRecorder
Imports Microsoft.Win32

Namespace DigitalVideoRecorderTests

    ''' <summary>
    ''' A fresh recording folder (the library's CaptureFolder registry value), SystemRoot (under which the DVR
    ''' file-watch folder lies), the 24-7 country code (UK), the DVR window built as Program.Main builds it
    ''' (through its host, with the program's settings; the folder is the current one, which the settings'
    ''' relative DataPath names), and a timer that answers (and records) its message boxes.
    ''' </summary>
    Friend NotInheritable Class DvrScope
        Implements IDisposable

        Private Const LibraryKey As String = "SOFTWARE\ElvaRia\ElvaRia Library"
        Friend ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "dvr55_" & Guid.NewGuid().ToString("N"))
        Friend ReadOnly Capture As String = Path.Combine(Dir, "Capture")
        Friend ReadOnly Boxes As New List(Of String)
        Private ReadOnly _timer As New Timer() With {.Interval = 50}
        Friend ReadOnly Host As New LibraryHost()
        Private ReadOnly _oldSystemRoot As String = Environment.GetEnvironmentVariable("SystemRoot")
        Private ReadOnly _cwd As String = Environment.CurrentDirectory

        Friend Sub New()
            Directory.CreateDirectory(Capture)
            Environment.SetEnvironmentVariable("SystemRoot", Dir)
            Environment.CurrentDirectory = Dir
            OBLETRA.Utility.CV247Utility.Instance.Write247RegistryValue("CountryCode", "44")
            OBLETRA.Utility.CV247Utility.Instance.Dispose()
            Using key = Registry.LocalMachine.CreateSubKey(LibraryKey)
                key.SetValue(CaptureAndConvert.Constants.REG_CaptureFolder, Capture)
            End Using
            AddHandler _timer.Tick, Sub()
                                        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible).ToList()
                                            Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                            Boxes.Add(If(text Is Nothing, box.Text, CStr(text.GetValue(box))))
                                            box.DialogResult = DialogResult.OK
                                        Next
                                    End Sub
            _timer.Start()
        End Sub

        Friend ReadOnly Property Form As CDVRMultipleCaptureDevices
            Get
                If Host.Window Is Nothing Then Host.OpenDVRDelegate()
                Return Host.Window
            End Get
        End Property

        ''' <summary>A private field, WithEvents control or property of the object (the window by default).</summary>
        Friend Function [Get](Of T)(name As String, Optional target As Object = Nothing) As T
            target = If(target, Form)
            Dim f As FieldInfo = target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
            If f IsNot Nothing Then Return CType(f.GetValue(target), T)
            Return CType(target.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(target), T)
        End Function

        ''' <summary>Runs a private method of the object (the window by default).</summary>
        Friend Function [Call](name As String, args As Object(), Optional target As Object = Nothing) As Object
            target = If(target, Form)
            Return target.GetType().GetMethods(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length).Invoke(target, args)
        End Function

        Friend Shared Function Pump(done As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
            Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
            While Not done() AndAlso DateTime.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            End While
            Return done()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Host.Window IsNot Nothing AndAlso Not Host.Window.IsDisposed Then Host.Window.Dispose()
            _timer.Dispose()
            OBLETRA.Utility.CV247Utility.Instance.Dispose()
            Environment.SetEnvironmentVariable("SystemRoot", _oldSystemRoot)
            Environment.CurrentDirectory = _cwd
            Using key = Registry.LocalMachine.CreateSubKey(OBLETRA.Utility.CV247Utility.CV247_REGISTRY_KEY)
                key.DeleteValue("CountryCode", False)
            End Using
            Using key = Registry.LocalMachine.CreateSubKey(LibraryKey)
                key.DeleteValue(CaptureAndConvert.Constants.REG_CaptureFolder, False)
            End Using
            Directory.Delete(Dir, True)
        End Sub
    End Class

End Namespace
