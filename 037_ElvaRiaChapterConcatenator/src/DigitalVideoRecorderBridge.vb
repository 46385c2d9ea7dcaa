' Stands in for the two members of 055_DigitalVideoRecorder that this program calls, while 055 does not build.
' When 055 builds: delete this file and add the ProjectReference to 055_DigitalVideoRecorder/src/DigitalVideoRecorder.vbproj.
Namespace DigitalVideoRecorder

    Friend Class DVRVideoTranscoder
        Public Const VIDEO_EDITOR_TEMP_DIR_PATH As String = "ElvaRia\VideoEditor"

        ''' <summary>A new unique file path with the given extension in CommonApplicationData\ElvaRia\VideoEditor.</summary>
        Public Shared Function GenerateOutputFilePath(ByVal outputFileExtension As String) As String
            Dim outputFolder As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), VIDEO_EDITOR_TEMP_DIR_PATH)
            System.IO.Directory.CreateDirectory(outputFolder)
            Return System.IO.Path.Combine(outputFolder, String.Format("{0}{1}", Guid.NewGuid.ToString("N"), outputFileExtension))
        End Function
    End Class

    Friend Class PlaybackInfo
        Private Shared ReadOnly SupportedFileFormat As New List(Of String) From {".avi", ".mpg", ".divx", ".mpeg", ".mpe", ".m1v", ".m2v", ".clk", ".dvr-ms", ".wtv", ".wmv", ".asf", ".vob", ".mp4", ".mov", ".m4p", ".m4v", ".m4a", ".mp3"}

        ''' <summary>True for the video formats the player handles (extension with its dot, any case).</summary>
        Public Shared Function IsValidCVVideo(ByVal videoExtension As String) As Boolean
            Return Not IsNothing(videoExtension) AndAlso SupportedFileFormat.Contains(videoExtension.ToLower)
        End Function
    End Class
End Namespace
