Imports System.IO
Imports System.Text

Public Class ManifestFileWriter

#Region "Public Funcs"
    Public Shared Sub WriteManifest()
        Try
            ' An existing file is never rewritten, so edits to the XML below only reach machines
            ' that don't have the file yet.
            If File.Exists(Application.StartupPath & "\AccessManager.dll.manifest") Then
                Exit Sub
            End If
            ' Lines are joined with a bare carriage return and indented with tabs; the content is
            ' plain ASCII, which matches the ASCII encoding used when writing.
            Dim s As String = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & vbCr & _
            "<assembly xmlns=""urn:schemas-microsoft-com:asm.v1"" manifestVersion=""1.0"">" & vbCr & _
            "<assemblyIdentity" & vbCr & vbTab & _
                "version=""1.1.0.0""" & vbCr & vbTab & _
                "processorArchitecture=""X86""" & vbCr & vbTab & _
                "name=""Microsoft.Winweb.ClickView""" & vbCr & vbTab & _
                "type=""win32""" & vbCr & _
            "/>" & vbCr & _
            "<description>.NET control deployment tool</description>" & vbCr & _
            "<dependency>" & vbCr & vbTab & _
                "<dependentAssembly>" & vbCr & vbTab & vbTab & _
                    "<assemblyIdentity" & vbCr & vbTab & vbTab & vbTab & _
                        "type=""win32""" & vbCr & vbTab & vbTab & vbTab & _
                        "name=""Microsoft.Windows.Common-Controls""" & vbCr & vbTab & vbTab & vbTab & _
                        "version=""6.0.0.0""" & vbCr & vbTab & vbTab & vbTab & _
                        "processorArchitecture=""X86""" & vbCr & vbTab & vbTab & vbTab & _
                        "publicKeyToken=""6595b64144ccf1df""" & vbCr & vbTab & vbTab & vbTab & _
                        "language=""*""" & vbCr & vbTab & vbTab & _
                    "/>" & vbCr & vbTab & _
                "</dependentAssembly>" & vbCr & _
            "</dependency>" & vbCr & _
            "</assembly>"
            ' FileMode.Create truncates any file that appears between the existence check and this
            ' call.
            Using fs As New FileStream(Application.StartupPath & "\AccessManager.dll.manifest", FileMode.Create)
                Dim Bytes As Byte() = Encoding.ASCII.GetBytes(s)
                fs.Write(Bytes, 0, Bytes.Length)
            End Using
        Catch ex As Exception
            MsgBox("ClickView could not complete the update process. Error: -2340" & vbCrLf & _
            "Please contact your system administrator.", MsgBoxStyle.Exclamation, "ClickView Publisher")
        End Try
    End Sub
#End Region

End Class
