Imports System.IO
Imports System.Text
Imports ElvaRiaPackageUtil.Log

Public Class ManifestFileWriter
    ' Create the manifest file for the backup utility if it doesn't exist.
    Public Shared Sub WriteManifest()
        Dim Appname As String
        Dim manifest As String
        Dim fileName As String
        Dim bytes() As Byte
        Dim fs As FileStream = Nothing

        Try
            ' "C:\Tools\Backup.exe" gives "Backup", which names both the file and the assembly
            ' identity.
            Appname = Path.GetFileNameWithoutExtension(Application.ExecutablePath)
        Catch ex As Exception
            ' "GetFileNameWithoutExtension" should not throw an exception, but just in case, just leave it.
            Return
        End Try

        Try
            ' An existing manifest is kept even if its content differs. Windows reads an
            ' external manifest when the process starts, so a newly written file takes effect
            ' on the next launch.
            If File.Exists(Application.StartupPath + "\" + Appname + ".exe.manifest") Then Return ' Found a manifest file. Exit (successfully).

            ' If no manifest file found, continue to create one.
            manifest = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" + vbCr + _
            "<assembly xmlns=""urn:schemas-microsoft-com:asm.v1"" manifestVersion=""1.0"">" + vbCr + _
            "<assemblyIdentity" + vbCr + _
            vbTab + "version=""1.1.0.0""" + vbCr + _
            vbTab + "processorArchitecture=""X86""" + vbCr + _
            vbTab + "name=""Microsoft.Winweb." + Appname + """" + vbCr + _
            vbTab + "type=""win32""" + vbCr + _
            "/>" + vbCr + _
            "<description>.NET control deployment tool</description>" + vbCr + _
            "<dependency>" + vbCr + _
            vbTab + "<dependentAssembly>" + vbCr + _
            vbTab + vbTab + "<assemblyIdentity" + vbCr + _
            vbTab + vbTab + vbTab + "type=""win32""" + vbCr + _
            vbTab + vbTab + vbTab + "name=""Microsoft.Windows.Common-Controls""" + vbCr + _
            vbTab + vbTab + vbTab + "version=""6.0.0.0""" + vbCr + _
            vbTab + vbTab + vbTab + "processorArchitecture=""X86""" + vbCr + _
            vbTab + vbTab + vbTab + "publicKeyToken=""6595b64144ccf1df""" + vbCr + _
            vbTab + vbTab + vbTab + "language=""*""" + vbCr + _
            vbTab + vbTab + "/>" + vbCr + _
            vbTab + "</dependentAssembly>" + vbCr + _
            "</dependency>" + vbCr + _
            "</assembly>"
            ' This must stay the same path as the existence check above, or the file would be
            ' rewritten on every run.
            fileName = Application.StartupPath + "\" + Appname + ".exe.manifest"
            fs = New FileStream(fileName, FileMode.Create)
            ' ASCII bytes are valid UTF-8, which matches the declared encoding. Any non-ASCII
            ' character in Appname is written as '?'.
            bytes = Encoding.ASCII.GetBytes(manifest)
            fs.Write(bytes, 0, bytes.Length)
            fs.Close()
        Catch e As Exception
            ' Something went wrong. The best thing to do at this point is to just ignore it. The software will still run without the manifest.
            LoggerManager(Of CvLogger).RecordMessage(e, Nothing, "{34DF01F6-DB8E-45E4-A4A1-1B03FA40741F}") ' 003
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Sub
End Class
