' Builds a WMFConverter when the first source file ends in ".wmv" and the WMV strategy flag is
' set. If the context has no "Profile" value, the default Profile is loaded synchronously and its
' bytes are written to a new temporary ".prx" file. When the converter raises Completed, the
' builder deletes that file along with its ".temp" and ".tmp" siblings. The path is kept in the
' _profile field, which every converter made by this builder instance shares.
Imports CaptureAndConvert
Imports System.IO
Imports System.Threading
Imports ElvaRia.Components.ProfileManager

Namespace VideoConversion

    ''' <summary>
    ''' A converter recompressing WMV files with <see cref="ConversionStrategy.WMV"/>.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class WMFBuilder
        Implements IVideoConverterBuilder

        Private _events As New Collections.Hashtable

        Private _profile As String

        Public Function CreateConverter(ByVal context As ConversionContext) As IVideoConverter Implements IVideoConverterBuilder.CreateConverter
            ' ToLower makes the extension check case-insensitive, so "CLIP.WMV" also matches.
            If Path.GetExtension(context.GetFirstSourceFile).ToLower = ".wmv" AndAlso ((context.Strategy And ConversionStrategy.WMV) = ConversionStrategy.WMV) Then
                Dim profileFile As String = context.GetValue(Of String)("Profile")
                Dim converter As WMFConverter

                ' Only a missing value (Nothing) triggers writing the default profile.
                If profileFile Is Nothing Then
                    ' write the default profile into a temporary file
                    Dim defaultProfile As New Profile()
                    defaultProfile.SyncLoad()
                    ' GetTempFileName creates an empty ".tmp" file, and only its extension is
                    ' swapped here, which is why cleanup also deletes the ".tmp" sibling.
                    profileFile = Path.ChangeExtension(Path.GetTempFileName(), "prx")
                    _profile = profileFile
                    Dim stream As New FileStream(profileFile, FileMode.Create)
                    Dim bytes() As Byte = defaultProfile.GetProfileBytes()
                    stream.Write(bytes, 0, bytes.Length)
                    stream.Close()
                End If

                converter = New WMFConverter(context.ApplicationSource, context.GetFirstSourceFile, context.SplitPoints, context.EnabledSegments, context.UseFrame, profileFile, context.TargetDirectory)

                ' _profile persists across calls, so this holds for every converter built after
                ' the first default profile was written, including ones given an explicit Profile.
                If _profile IsNot Nothing Then
                    AddHandler converter.Completed, AddressOf Converter_Completed
                End If

                Return converter
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Deletes the profile file and its sibling ".temp" and ".tmp" files. File.Delete does not throw when a
        ''' file is absent.
        ''' </summary>
        Private Sub Converter_Completed(ByVal sender As Object, ByVal e As EventArgs)
            ' clean up the profile file
            File.Delete(Path.ChangeExtension(_profile, "temp"))
            File.Delete(Path.ChangeExtension(_profile, "tmp"))
            File.Delete(_profile)
        End Sub

        ''' <summary>
        ''' Looks up the wait handle stored under the sender in _events, signals it and removes the
        ''' entry; a sender with no entry is ignored.
        ''' </summary>
        Private Sub Profile_Loaded(ByVal sender As Object, ByVal e As EventArgs)
            Dim waitHandle As ManualResetEvent = CType(_events(sender), ManualResetEvent)
            If waitHandle IsNot Nothing Then
                waitHandle.Set()
                _events.Remove(sender)
            End If
        End Sub

    End Class
End Namespace
