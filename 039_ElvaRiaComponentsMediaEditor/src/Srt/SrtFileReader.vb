' Reads an SRT file one segment at a time in a forward-only, data-reader style. Open must be
' called before Read. Each successful Read fills Current with a new segment and returns True; once
' the stream ends, Read returns False and clears Current. A block is one index line, one time line
' and text lines up to the next blank line or end of file. Any format mismatch raises
' InvalidSrtFormatException carrying the line counter.
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.IO

Namespace Srt
Public Class SrtFileReader
    Implements IDisposable

    Private _stream As StreamReader
    Private _fileName As String
    Private _current As SrtSegment
    ''' <summary>
    ''' The counter starts at -1 so the first line read is numbered 0; exceptions therefore report
    ''' zero-based line numbers.
    ''' </summary>
    Private _line As Integer = -1
    Private _indexRegex As New Regex("^\s*(?'index'\d+)\s*$")
    ''' <summary>
    ''' Accepts an optional day prefix such as "1." and hours, minutes or seconds written with one
    ''' or two digits; the fraction after the comma is limited to one to three digits.
    ''' </summary>
    Private _timeRegex As New Regex("^\s*(?'fromTime'(\d*\.)?([0-2])?[0-9]:([0-5])?[0-9]:([0-5])?[0-9])(,(?'fromTicks'\d{1,3}))?\s*-->\s*(?'toTime'(\d*\.)?([0-2])?[0-9]:([0-5])?[0-9]:([0-5])?[0-9])(,(?'toTicks'\d{1,3}))?\s*$")

    Public Sub New(ByVal fileName As String)
        Me._fileName = fileName
    End Sub

    Public Sub Open()
        _stream = New StreamReader(_fileName)
    End Sub

    ''' <summary>
    ''' Repeated calls do nothing once the stream has been released.
    ''' </summary>
    Public Sub Close()
        If Not _stream Is Nothing Then
            _stream.Close()
            _stream = Nothing
            _current = Nothing
        End If
    End Sub

    Private Function SafeTrimString(ByVal s As String) As String
        If s Is Nothing Then
            Return Nothing
        Else
            Return s.Trim()
        End If
    End Function

    ''' <summary>
    ''' Treats Nothing as empty, so reaching the end of the file also ends a text block.
    ''' </summary>
    Private Function TrimStringIsNullOrEmpty(ByVal s As String) As Boolean
        If s Is Nothing Then
            Return True
        Else
            Return (s.Trim() = String.Empty)
        End If
    End Function

    Public Function Read() As Boolean
        Dim line As String
        Dim found As Boolean = False

        ' Skips leading blank lines; Nothing from ReadLine ends the loop as well, meaning the end
        ' of the stream.
        Do
            'Find beginning of block. 
            'Assume there may be more than one blank line between each block.
            line = Me.ReadLine()
            If line Is Nothing Then
                'End of stream
                found = True
            ElseIf line.Trim().Length > 0 Then
                found = True
            End If
        Loop Until found

        If Not line Is Nothing Then
            'Read block
            Try
                _current = New SrtSegment()

                'Result should be a line containing a number (index)
                Dim m As Match = _indexRegex.Match(line)
                ' Throws if the first non-blank line is not a lone integer; _line then points at
                ' that line.
                Me.ValidMatch(m)

                _current.Index = Integer.Parse(m.Groups("index").Value)

                'Next line should be a start time -> end time
                line = Me.ReadLine()
                ' A missing time line at the end of the file is matched as an empty string, so it
                ' fails validation instead of raising a null error.
                m = _timeRegex.Match(If(line, String.Empty))
                Me.ValidMatch(m)

                ' Joins the fraction with a dot for TimeSpan.Parse, which reads it as a decimal
                ' fraction of a second. For example, "00:01:02" with "5" becomes "00:01:02.5",
                ' which is 62.5 s, and "500" gives the same; with no fraction, ".0" is used.
                Dim timeStr As String = String.Format("{0}.{1}", _
                    m.Groups("fromTime").Value, _
                    If(m.Groups("fromTicks").Success, m.Groups("fromTicks").Value, "0"))
                _current.StartTime = TimeSpan.Parse(timeStr)

                timeStr = String.Format("{0}.{1}", _
                    m.Groups("toTime").Value, _
                    If(m.Groups("toTicks").Success, m.Groups("toTicks").Value, "0"))
                _current.EndTime = TimeSpan.Parse(timeStr)

                'Follow by one or more lines of Text. The block ends with an empty line. 
                Dim blockEnd As Boolean = False
                ' The terminating blank line is consumed here. A block with no text lines yields a
                ' segment with empty Subtitles.
                Do
                    line = Me.ReadLine()
                    blockEnd = Me.TrimStringIsNullOrEmpty(line)
                    If Not blockEnd Then
                        _current.Subtitles.Add(line)
                    End If
                Loop Until blockEnd
            Catch ex As Exception
                ' Current is cleared before rethrowing, so callers never see a half-built segment.
                _current = Nothing
                Throw ex
            End Try
            Return True
        Else
            _current = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' Counts only lines actually read, so the counter stays on the last line once the stream ends.
    ''' </summary>
    Private Function ReadLine() As String
        Dim line As String = _stream.ReadLine()
        If Not line Is Nothing Then
            _line += 1
        End If
        Return line
    End Function

    Private Sub ValidMatch(ByVal match As Match)
        If match Is Nothing OrElse Not match.Success Then
            _current = Nothing
            Throw New InvalidSrtFormatException(_line)
        End If
    End Sub

    Public ReadOnly Property Current() As SrtSegment
        Get
            Return _current
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub
End Class
End Namespace
