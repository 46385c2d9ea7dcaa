Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports SelvoRa

Namespace SelvoRaTests

    ''' <summary>
    ''' One backup setting: a temp live library (CVDB.mdb) named in HKLM ElvaRia Library (Mono's registry, by
    ''' CvNetEx's spelling of the key), a temp backup target, and no backupconfig.ini or manifest beside the
    ''' running exe (the test host's), before and after.
    ''' </summary>
    Public NotInheritable Class BackupScope
        Implements IDisposable

        Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "selvora_" & Guid.NewGuid().ToString("N"))
        Public ReadOnly LiveDb As String = Path.Combine(Root, "live", "CVDB.mdb")
        Public ReadOnly Target As String = Path.Combine(Root, "target")
        Public Shared ReadOnly ConfigFile As String = CvBackupConfiguration.GetConfigurationFilePath()
        Public Shared ReadOnly ManifestFile As String = Application.ExecutablePath & ".manifest"
        Private ReadOnly _registry As New ZalroNexTests.RegistryScope()

        Public Sub New()
            Directory.CreateDirectory(Path.GetDirectoryName(LiveDb))
            Directory.CreateDirectory(Target)
            File.WriteAllText(LiveDb, "live")
            Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\ElvaRia\ElvaRia Library")
                key.SetValue("DatabasePath", LiveDb)
                key.SetValue("DataPath", Path.Combine(Root, "live"))
            End Using
            File.Delete(ConfigFile)
        End Sub

        Public Sub WriteConfig(targetPath As String)
            File.WriteAllText(ConfigFile, "TargetPath=" & targetPath & Environment.NewLine)
        End Sub

        Public Shared Function LoadConfig() As CvBackupConfiguration
            Dim config As New CvBackupConfiguration()
            config.LoadConfiguration()
            Return config
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            File.Delete(ConfigFile)
            File.Delete(ManifestFile)
            _registry.Dispose()
            Directory.Delete(Root, True)
        End Sub
    End Class

    ''' <summary>
    ''' Answers every message box that opens on the UI thread while it lives (Mono's MessageBoxForm) with Answer,
    ''' and keeps their texts.
    ''' </summary>
    Public NotInheritable Class MessageBoxAnswerer
        Implements IDisposable

        Public ReadOnly Texts As New List(Of String)
        Public Answer As DialogResult = DialogResult.OK
        Private ReadOnly _timer As New System.Windows.Forms.Timer() With {.Interval = 50}

        Public Sub New()
            AddHandler _timer.Tick, AddressOf Answer_Tick
            _timer.Start()
        End Sub

        Private Sub Answer_Tick(sender As Object, e As EventArgs)
            For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible).ToList()
                Texts.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                box.DialogResult = Answer
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _timer.Dispose()
        End Sub
    End Class

    Public Module FormDriver
        Public Function Ctl(Of T As Control)(form As Form, name As String) As T
            Return CType(form.Controls.Find(name, True)(0), T)
        End Function

        ''' <summary>Pumps the UI thread until done() holds (at most 20 s).</summary>
        Public Function PumpUntil(done As Func(Of Boolean)) As Boolean
            Dim until = DateTime.Now.AddSeconds(20)
            While Not done() AndAlso DateTime.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            End While
            Return done()
        End Function

        Public Function FormThread(form As CVBackupForm, field As String) As Threading.Thread
            Return CType(GetType(CVBackupForm).GetField(field, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), Threading.Thread)
        End Function
    End Module

End Namespace
