Imports System.Diagnostics

''' <summary>
''' Launches the DVR recorder process for a work thread.
''' </summary>
Public Class NativeMethods

    ''' <summary>
    ''' The work thread's log; the launch is written to it when set.
    ''' </summary>
    Public Property Logger As TextWriterTraceListener

    ''' <summary>
    ''' Starts the program that commandLine begins with (up to its ".exe") with the rest of the line as
    ''' its arguments, in workDir, and returns its process. The desktop names the window station of
    ''' the session the recorder belonged to; the recorder shows a window only when visible.
    ''' </summary>
    Public Function Launch(ByVal commandLine As String, ByVal desktop As String, ByVal workDir As String, ByVal visible As Boolean) As Process
        Dim exeEnd As Integer = commandLine.IndexOf(".exe", StringComparison.OrdinalIgnoreCase) + 4
        Dim info As New ProcessStartInfo(commandLine.Substring(0, exeEnd).Trim(""""c), commandLine.Substring(exeEnd).Trim())
        info.WorkingDirectory = workDir
        info.UseShellExecute = False
        info.CreateNoWindow = Not visible
        If Not IsNothing(Logger) Then
            Logger.WriteLine("Launch on " & desktop & ": " & commandLine)
            Logger.Flush()
        End If
        Return Process.Start(info)
    End Function
End Class
