Imports System.IO
Imports Microsoft.Win32
Imports OBLETRA.Utility

Namespace OBLETRATests

    ''' <summary>
    ''' One test's 24-7 setting: an empty HKLM 24-7 key (Mono's registry) with the given country code, and a temp
    ''' folder as SystemRoot, under which the DVR file-watch and log folders lie. CV247Utility is started afresh.
    ''' </summary>
    Public NotInheritable Class Scope247
        Implements IDisposable

        Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "obletra_" & Guid.NewGuid().ToString("N"))
        Private ReadOnly _oldSystemRoot As String = Environment.GetEnvironmentVariable("SystemRoot")

        Public Sub New(Optional countryCode As Integer = 61)
            Directory.CreateDirectory(Root)
            Environment.SetEnvironmentVariable("SystemRoot", Root)
            ClearKey()
            If countryCode <> 0 Then CV247Utility.Instance.Write247RegistryValue("CountryCode", countryCode.ToString())
            CV247Utility.Instance.Dispose()
        End Sub

        Public Shared Sub ClearKey()
            Using key = Registry.LocalMachine.CreateSubKey(CV247Utility.CV247_REGISTRY_KEY)
                For Each name In key.GetValueNames()
                    key.DeleteValue(name)
                Next
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            CV247Utility.Instance.Dispose()
            ClearKey()
            Environment.SetEnvironmentVariable("SystemRoot", _oldSystemRoot)
            Directory.Delete(Root, True)
        End Sub
    End Class

End Namespace
