' Supplies the Access Manager's logging. AmLog binds the shared LoggerManager to
' AccessManagerLogger under the "Access Manager" category and adds an optional plain-text debug
' log switched by a registry value. AccessManagerLogger sets the log folder and file prefix that
' the base logger uses.
Imports ElvaRiaPackageUtil

Imports System.IO
Imports Microsoft.Win32

Public Class AmLog
    Inherits Log.LoggerManager(Of AccessManagerLogger)
    Shared Sub New()
        Log.LoggerManager(Of AccessManagerLogger).CategoryName = "Access Manager"
    End Sub
    Public Shared DetailedLogging As String = ""
    ''' <summary>
    ''' DetailedLogging caches the switch: empty means not yet read, then ON or OFF.
    ''' DetailedRequestLog is read once per process and only "1" turns the log on. Any failure, such
    ''' as a missing Logs folder that AppendText will not create, turns it off for the rest of the
    ''' run. Setting the field back to empty forces a re-read.
    ''' </summary>
    Public Shared Sub DetailedLog(ByVal msg As String)
        If DetailedLogging = "OFF" Then
            Exit Sub
        End If
        Try
            If String.IsNullOrEmpty(DetailedLogging) Then
                Using regClick As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ElvaRia\ElvaRia Library")
                    If regClick Is Nothing Then
                        DetailedLogging = "OFF"
                    Else
                        If regClick.GetValue("DetailedRequestLog") = "1" Then
                            DetailedLogging = "ON"
                        Else
                            DetailedLogging = "OFF"
                        End If
                    End If
                End Using
            End If

            If DetailedLogging = "ON" Then
                Using sw As StreamWriter = File.AppendText(AppDomain.CurrentDomain.BaseDirectory & "\Logs\CalnoRexDebugLog.txt")
                    sw.WriteLine("{0}", msg)
                End Using
            End If
        Catch ex As Exception
            DetailedLogging = "OFF"
        End Try
    End Sub
End Class

Public Class AccessManagerLogger
    Inherits Log.LoggerBase

    Public Sub New()
        DirectoryPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, String.Format("{0}{1}\", "Logs\", "ElvaRia Access Manager"))
        FilePrefix = "CalnoRexLog"
    End Sub
End Class
