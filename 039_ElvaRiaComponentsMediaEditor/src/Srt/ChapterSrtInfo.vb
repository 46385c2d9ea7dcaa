Namespace Srt
''' <summary>
''' One chapter handed to <see cref="SrtStitcher.MergeSubtitles"/>: its length in whole seconds and
''' its subtitle file, if it has one.
''' </summary>
Public Class ChapterSrtInfo
    Public Property ChapterDuration As Integer
    Public Property SrtAvailable As Boolean
    Public Property SrtFilePath As String
End Class

''' <summary>
''' A span of a video that <see cref="SrtUtilities"/> checks for subtitles. TimeSpan.MaxValue as
''' Duration means "to the end".
''' </summary>
Public Structure Chapter
    Public StartTime As TimeSpan
    Public Duration As TimeSpan
End Structure
End Namespace
