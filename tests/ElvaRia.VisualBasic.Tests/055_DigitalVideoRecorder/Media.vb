Imports System.Diagnostics
Imports System.IO

Namespace DigitalVideoRecorderTests

    ''' <summary>Test clips made with ffmpeg.exe (Debian's ffmpeg on PATH).</summary>
    Friend Module Media
        ''' <summary>A clip of the given seconds with picture and sound, in the container the arguments ask for.</summary>
        Friend Function Make(path As String, format As String, Optional seconds As Integer = 4) As String
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(path))
            Dim args As String = String.Format("-y -v error -f lavfi -i testsrc=duration={0}:size=160x120:rate=25 -f lavfi -i sine=duration={0} -c:v mpeg2video -c:a mp2 {1} ""{2}""", seconds, format, path)
            Using p As Process = Process.Start(New ProcessStartInfo("ffmpeg.exe", args) With {.UseShellExecute = False})
                p.WaitForExit()
            End Using
            Return path
        End Function
    End Module

End Namespace
