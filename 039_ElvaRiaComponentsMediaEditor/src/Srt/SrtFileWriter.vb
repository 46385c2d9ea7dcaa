' Writes SRT blocks sequentially to a file. Open creates the file, each AppendSegment call writes
' one block, and Close or Dispose releases it.
Imports System.IO

Namespace Srt
Public Class SrtFileWriter
    Implements IDisposable

    Private _writer As StreamWriter
    Private _fileName As String
    ''' <summary>
    ''' Running block number; AppendSegment writes this counter instead of the segment's own Index,
    ''' so output is numbered 1, 2, 3 and so on.
    ''' </summary>
    Private _index As Integer = 0

    Public Sub New(ByVal fileName As String)
        Me._fileName = fileName
    End Sub

    Public Sub Open()
        _writer = New StreamWriter(_fileName)
        _index = 0
    End Sub

    Public Sub Close()
        If Not _writer Is Nothing Then
            _writer.Close()
            _writer = Nothing
        End If
    End Sub

    Public Sub AppendSegment(ByVal segment As SrtSegment)
        'Add a blank line at the start of each block (except the first one)
        If _index > 0 Then
            ' The separator goes before each block rather than after, so the file ends with the
            ' last text line and no trailing blank line.
            _writer.WriteLine(String.Empty)
        End If
        'Index
        _index += 1
        _writer.WriteLine(_index)
        'Time
        _writer.WriteLine(String.Format("{0}  -->  {1}", _
            TimeSpanToSrtTime(segment.StartTime), _
            TimeSpanToSrtTime(segment.EndTime)))
        'Subtitle text
        Dim subtitle As String
        For Each subtitle In segment.Subtitles
            _writer.WriteLine(subtitle)
        Next

    End Sub

    ''' <summary>
    ''' Produces two-digit hours, minutes and seconds and three-digit milliseconds; for example,
    ''' 62.5 s gives "00:01:02,500".
    ''' </summary>
    Private Function TimeSpanToSrtTime(ByVal timeSpan As TimeSpan) As String
        Return String.Format("{0:d2}:{1:d2}:{2:d2},{3:d3}", _
            timeSpan.Hours, _
            timeSpan.Minutes, _
            timeSpan.Seconds, _
            timeSpan.Milliseconds)
    End Function


    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Close()
    End Sub
End Class
End Namespace
