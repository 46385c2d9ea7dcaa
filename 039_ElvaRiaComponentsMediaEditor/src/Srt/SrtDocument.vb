' Holds an SRT subtitle file in memory as an ordered list of segments, loading it line by line and
' saving it through SrtFileWriter. Load starts a segment wherever an index line is directly
' followed by a time line. Every other line becomes text of the current segment, and trailing
' blank lines are trimmed before the segment is stored. Save writes segments in list order, so
' callers that add or edit segments control the output order. HasSubtitle relies on the private
' comparer and expects segments sorted by time without overlaps.
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.IO

Namespace Srt
Public Class SrtDocument
    Private _segments As New List(Of SrtSegment)
    ''' <summary>
    ''' An index line is a lone integer, with surrounding whitespace allowed.
    ''' </summary>
    Private _indexRegex As New Regex("^\s*(?'index'\d+)\s*$")
    ''' <summary>
    ''' The comma after the seconds is required, but the millisecond digits may be absent; GetValue
    ''' then yields 0.
    ''' </summary>
    Private _timeRegex As New Regex("^\s*(?<fh>\d{2}):(?<fm>\d{2}):(?<fs>\d{2})(\,(?<fms>\d+)?)\s*-->\s*(?<th>\d{2}):(?<tm>\d{2}):(?<ts>\d{2})(\,(?<tms>\d+)?)\s*$")

    Public Sub New()

    End Sub

    Public ReadOnly Property Segments() As List(Of SrtSegment)
        Get
            Return _segments
        End Get
    End Property

    ''' <summary>
    ''' Turns a regex group into an integer, returning 0 when the group did not match or captured
    ''' nothing.
    ''' </summary>
    Private Function GetValue(ByVal g As Group) As Integer
        If g.Success AndAlso g.Value.Length > 0 Then
            Return Integer.Parse(g.Value)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Replaces any existing segments. Text lines before the first index/time pair are dropped
    ''' because no segment exists yet to hold them.
    ''' </summary>
    Public Sub Load(ByVal fileName As String)
        _segments.Clear()
        Dim lines As New List(Of String)
        Dim sr As New IO.StreamReader(fileName)
        While Not sr.EndOfStream
            lines.Add(sr.ReadLine())
        End While
        sr.Close()

        Dim current As SrtSegment = Nothing
        Dim lineNumber As Integer = 0

        While lineNumber < lines.Count
            ' Records whether this position began a new segment, which decides whether the scan
            ' advances by two lines or by one.
            Dim isTime As Boolean = False
            'Can we read the next two lines?
            If lineNumber < lines.Count - 1 Then
                'Check for line 1 being an index and line 2 being a timespan pair
                Dim miIndex As Match = _indexRegex.Match(lines(lineNumber))
                ' A header is recognized only when both lines match, so a text line holding just a
                ' number followed by a time line also starts a new segment.
                Dim miTime As Match = _timeRegex.Match(lines(lineNumber + 1))

                If miIndex.Success AndAlso miTime.Success Then
                    isTime = True

                    'Add current seg to the segments list
                    If Not current Is Nothing Then
                        TrimEmptyLines(current)
                        _segments.Add(current)
                    End If

                    'Create a new instance of segment
                    Dim ix As Integer = Me.GetValue(miIndex.Groups("index"))
                    Dim fh As Integer = Me.GetValue(miTime.Groups("fh"))
                    Dim fm As Integer = Me.GetValue(miTime.Groups("fm"))
                    Dim fs As Integer = Me.GetValue(miTime.Groups("fs"))
                    Dim fms As Integer = Me.GetValue(miTime.Groups("fms"))
                    Dim th As Integer = Me.GetValue(miTime.Groups("th"))
                    Dim tm As Integer = Me.GetValue(miTime.Groups("tm"))
                    Dim ts As Integer = Me.GetValue(miTime.Groups("ts"))
                    Dim tms As Integer = Me.GetValue(miTime.Groups("tms"))

                    current = New SrtSegment
                    current.Index = ix
                    ' The millisecond digits are used as a plain count: "00:01:02,500" gives 62.5
                    ' s, while ",5" gives 5 ms.
                    current.StartTime = New TimeSpan(0, fh, fm, fs, fms)
                    current.EndTime = New TimeSpan(0, th, tm, ts, tms)

                    'Skip this index and the time to the next line
                    lineNumber += 2
                End If
            End If

            ' Blank lines are added here too; only those at the end of a segment are later
            ' trimmed, so blank lines in the middle of the text stay.
            If Not isTime Then
                If Not current Is Nothing Then
                    'Is not the index and timespan, consider it a line of subtitle text
                    current.Subtitles.Add(lines(lineNumber))
                End If
                lineNumber += 1
            End If
        End While

        ' The last segment has no following header to flush it, so it is stored here.
        If Not current Is Nothing Then
            'Add current seg to the segments list
            TrimEmptyLines(current)
            _segments.Add(current)
        End If
    End Sub

    ''' <summary>
    ''' Removes blank or whitespace-only lines from the end only, stopping at the first line with
    ''' text; interior blank lines are kept.
    ''' </summary>
    Private Sub TrimEmptyLines(ByVal seg As SrtSegment)
        Dim i As Integer
        For i = seg.Subtitles.Count - 1 To 0 Step -1
            Dim line As String = seg.Subtitles(i)
            If Not line Is Nothing AndAlso line.Trim() <> String.Empty Then
                Exit For
            Else
                seg.Subtitles.RemoveAt(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The Finally closes the writer even when a write fails partway.
    ''' </summary>
    Public Sub Save(ByVal fileName As String)
        Dim writer As New SrtFileWriter(fileName)
        writer.Open()
        Try
            For Each seg As SrtSegment In _segments
                writer.AppendSegment(seg)
            Next
        Finally
            writer.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a probe segment for the range and binary-searches with SegmentComparer, which treats
    ''' any overlap as a match. The result is meaningful only if Segments is sorted by time with no
    ''' overlaps. Example: a probe of 10–12 s against a stored 11–15 s segment compares equal, so
    ''' the method returns True.
    ''' </summary>
    Public Function HasSubtitle(ByVal startTime As TimeSpan, ByVal endTime As TimeSpan) As Boolean
        Dim s As New SrtSegment(0, startTime, endTime, New StringCollection)
        Dim index As Integer = Segments.BinarySearch(s, New SegmentComparer())
        Return (index >= 0 AndAlso index < Segments.Count)
    End Function

    ''' <summary>
    ''' Appends at the end without sorting or renumbering, and returns the segment's own Index, not
    ''' its position in the list.
    ''' </summary>
    Public Function AddNewSegment(ByVal newSegment As SrtSegment) As Integer
        Dim newIndex As Integer = 0
        Try
            If Not _segments Is Nothing Then
                _segments.Add(newSegment)
                newIndex = newSegment.Index
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return newIndex
    End Function

    ''' <summary>
    ''' Orders time ranges so that any two ranges that overlap or touch compare as equal.
    ''' </summary>
    Private Class SegmentComparer
        Implements IComparer(Of SrtSegment)

        Public Function Compare(ByVal x As SrtSegment, ByVal y As SrtSegment) As Integer Implements System.Collections.Generic.IComparer(Of SrtSegment).Compare
            ' The comparison is strict, so a segment ending exactly when y starts compares equal;
            ' for example, 5–10 s against 10–12 s.
            If x.EndTime < y.StartTime Then
                Return -1
            ElseIf x.StartTime > y.EndTime Then
                Return 1
            Else
                Return 0
            End If
        End Function

    End Class
End Class
End Namespace
