Imports Microsoft.Win32
Imports Xunit

Namespace ZalroNexTests

    ''' <summary>
    ''' Tests that write the ElvaRia registry keys run one at a time in this collection.
    ''' </summary>
    <CollectionDefinition("ElvaRia registry", DisableParallelization:=True)>
    Public Class ElvaRiaRegistryCollection
    End Class

    ''' <summary>
    ''' Gives each test empty (Mono-emulated) HKLM ElvaRia Library and 24-7 keys and empties them afterwards.
    ''' Keys are opened by the very names ZalroNex uses ("\\" included) and closed after each write: Mono's
    ''' registry caches each spelling of a key name apart, and closing one handle of a key ends the others.
    ''' </summary>
    Public NotInheritable Class RegistryScope
        Implements IDisposable

        Public Const LibraryPath As String = "SOFTWARE\\ElvaRia\\ElvaRia Library"
        Public Const Path247 As String = "SOFTWARE\\ElvaRia\\ElvaRia 24-7"

        Public Sub New()
            Clear()
        End Sub

        Public Sub SetLibrary(name As String, value As Object, Optional kind As RegistryValueKind = RegistryValueKind.Unknown)
            SetValue(LibraryPath, name, value, kind)
        End Sub

        Public Sub Set247(name As String, value As Object)
            SetValue(Path247, name, value, RegistryValueKind.Unknown)
        End Sub

        Public Shared Sub SetValue(path As String, name As String, value As Object, kind As RegistryValueKind)
            Using key = Registry.LocalMachine.CreateSubKey(path)
                If kind = RegistryValueKind.Unknown Then key.SetValue(name, value) Else key.SetValue(name, value, kind)
            End Using
        End Sub

        Public Sub Clear()
            For Each path In {LibraryPath, Path247}
                Using key = Registry.LocalMachine.CreateSubKey(path)
                    For Each name In key.GetValueNames()
                        key.DeleteValue(name)
                    Next
                End Using
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Clear()
        End Sub
    End Class

End Namespace
