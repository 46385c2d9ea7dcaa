Imports ElvaRia.Components.MediaEditor.Srt

''' <summary>
''' Tidies the subtitles taken from a live (DVB) broadcast: blocks are put in time order and a block
''' that repeats the text of the one before it is merged into it (the repeat's end time kept).
''' </summary>
Public Class LiveCaptionService
    Private ReadOnly _document As SrtDocument

    Private Sub New(ByVal document As SrtDocument)
        _document = document
    End Sub

    Public Shared Function SyncAndCompress(ByVal srtFile As String) As LiveCaptionService
        Dim source As New SrtDocument()
        source.Load(srtFile)
        Dim target As New SrtDocument()
        Dim last As SrtSegment = Nothing
        For Each segment As SrtSegment In source.Segments.OrderBy(Function(s) s.StartTime)
            If Not IsNothing(last) AndAlso String.Join(vbLf, last.Subtitles.Cast(Of String)()) = String.Join(vbLf, segment.Subtitles.Cast(Of String)()) Then
                If segment.EndTime > last.EndTime Then last.EndTime = segment.EndTime
            Else
                last = New SrtSegment(segment)
                target.Segments.Add(last)
            End If
        Next
        Return New LiveCaptionService(target)
    End Function

    Public Sub Write(ByVal srtFile As String)
        _document.Save(srtFile)
    End Sub
End Class
