Imports System.Collections

''' <summary>
''' Extension lists for playable files and for CV DVR recordings. Lookups lower-case the argument,
''' so entries must stay lower-case with their leading dot.
''' </summary>
Public Class PlaybackInfo

    Private Shared Property SupportedFileFormat As List(Of String)
    Private Shared Property SupportedQTFiles As IList(Of String)
    Private Shared Property SupportedCVDVRRecordingFiles As IList(Of String)

    Shared Sub New()
        SupportedQTFiles = New List(Of String)
        SupportedQTFiles.Add(".mp4")
        SupportedQTFiles.Add(".mov")
        SupportedQTFiles.Add(".m4p")
        SupportedQTFiles.Add(".m4v")
        SupportedQTFiles.Add(".m4a")
        SupportedQTFiles.Add(".mp3")

        SupportedFileFormat = New List(Of String)
        SupportedFileFormat.Add(".avi")
        SupportedFileFormat.Add(".mpg")
        SupportedFileFormat.Add(".divx")
        SupportedFileFormat.Add(".mpeg")
        SupportedFileFormat.Add(".mpe")
        SupportedFileFormat.Add(".m1v")
        SupportedFileFormat.Add(".m2v")
        SupportedFileFormat.Add(".clk")

        SupportedFileFormat.Add(".dvr-ms")
        SupportedFileFormat.Add(".wtv")
        SupportedFileFormat.Add(".wmv")
        SupportedFileFormat.Add(".asf")
        SupportedFileFormat.Add(".vob")
        ' Copies the QuickTime entries at this point, so SupportedQTFiles must be filled first;
        ' anything added to it later is not playable.
        SupportedFileFormat.AddRange(SupportedQTFiles)

        'CV_M3927' DVR 9 and 21 only support MCE format and WTV
        SupportedCVDVRRecordingFiles = New List(Of String)
        ' .mpg, .dvr-ms and .wtv are also in the playable list.
        SupportedCVDVRRecordingFiles.Add(".mpg")
        SupportedCVDVRRecordingFiles.Add(".dvr-ms")
        SupportedCVDVRRecordingFiles.Add(".wtv")
    End Sub

    ''' <summary>
    ''' Expects the extension with its dot: ".MP4" matches, "mp4" does not. Nothing gives False.
    ''' </summary>
    Public Shared Function IsValidCVVideo(ByVal videoExtension As String) As Boolean
        Return Not IsNothing(videoExtension) AndAlso SupportedFileFormat.Contains(videoExtension.ToLower)
    End Function

    Public Shared Function IsQTVideo(ByVal videoExtension As String) As Boolean
        Return Not IsNothing(videoExtension) AndAlso SupportedQTFiles.Contains(videoExtension.ToLower)
    End Function

    Public Shared Function IsValidCVDVRRecordingVideo(ByVal videoExtension As String) As Boolean
        Return Not IsNothing(videoExtension) AndAlso SupportedCVDVRRecordingFiles.Contains(videoExtension.ToLower)
    End Function

#Region "DVR 9 and 21 File Format Support"

    '   CV MCE Only '
    ' .    mpegvideo (MPEG-1 Video)
    ' .    mpeg2video(MPEG-2 Video)
    ' .    h264 (MPEG4-AVC (H.264))
    ' .    aac (Advanced Audio Coding (AAC))
    ' .    pcm_alaw (PCM A-law audio)
    ' .    pcm_mulaw (PCM mu-law audio)
    ' .    mp3 (MP3 (MPEG audio layer 3))
    ' .    msmpeg4v3 (MPEG-4 part 2 Microsoft variant version 3)
    ' .    mp4a (MPEG-4 AAC (MPEG-4 Audio))

    '  windows windows native formats
    '• WTV
    '• WMV v7, 8, 9, and WMV Advanced Profile (formerly VC-1) video
    '• ASF v7, 8, 9 and ASF Advanced Profile
    '• Microsoft MPEG-4 Part 2, ISO MPEG-4 Part 2, H.263 video
    '• MJPEG video
    '• H.264 video
    '• WMA v7, 8, 9, and WMA Professional audio
    '• Multi-track WMA audio (up to 6 output channels)
    '• MP3 audio
    '• a-law and µ-law audio
    '• raw PCM audio
    '• JPEG still image 

    Public Shared Function GetCVSupportedFileList() As IList(Of String)
        ' Display names for the user, not extensions. A new list is built on each call, so callers
        ' may change it.
        Return New List(Of String)(New String() {"MPEG-1", "MPEG-2", "MPEG-4 (DivX, XViD)", "MPEG-4 (H.264/AAC)", "DVR-MS", "ASF/WMV", "ElvaRia Video Package (.clk)"})
    End Function
#End Region


End Class
