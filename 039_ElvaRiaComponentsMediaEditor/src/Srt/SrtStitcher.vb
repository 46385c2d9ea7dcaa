' Concatenates the SRT files of consecutive chapters into one file, shifting each chapter's times
' by the total duration of the chapters before it.
Imports System.Collections.Generic
Imports System.Linq

Namespace Srt
Public Class SrtStitcher

    ''' <summary>
    ''' Enumerates the queue in order without dequeuing it. Returns False and writes nothing when
    ''' the queue is Nothing or empty. Otherwise it saves the merged document, even if no chapter
    ''' had a usable SRT, and returns True. Load and Save errors propagate to the caller.
    ''' </summary>
    Public Function MergeSubtitles(ByVal sourceSrtInfo As Queue(Of ChapterSrtInfo), ByVal outputSrtFile As String) As Boolean
        Dim merged As Boolean = False
        Dim docOut As SrtDocument = Nothing

        Try
            If Not sourceSrtInfo Is Nothing AndAlso sourceSrtInfo.Count > 0 Then
                docOut = New SrtDocument()
                Dim index As Integer = 0
                ' Cumulative offset in whole seconds, built from ChapterDuration.
                Dim offset As Integer = 0

                'Iterate through the sorted queue of chapters
                For Each srtInfo As ChapterSrtInfo In sourceSrtInfo
                    If srtInfo.SrtAvailable AndAlso Not String.IsNullOrEmpty(srtInfo.SrtFilePath) AndAlso IO.File.Exists(srtInfo.SrtFilePath) Then
                        Dim addedSegmentCount As Integer = 0

                        Dim doc As New SrtDocument()
                        doc.Load(srtInfo.SrtFilePath)
                        For Each seg As SrtSegment In doc.Segments
                            'Adjust the segments according to the chapter offsets
                            Dim newIndex As Integer = index + seg.Index
                            ' Example: a first chapter of 600 s moves a second-chapter segment at
                            ' 5 s to 605 s.
                            Dim newStart As TimeSpan = seg.StartTime.Add(TimeSpan.FromSeconds(offset))
                            Dim newEnd As TimeSpan = seg.EndTime.Add(TimeSpan.FromSeconds(offset))

                            ' AddNewSegment returns the segment's Index, not a count, so each add counts once.
                            docOut.AddNewSegment(New SrtSegment(newIndex, newStart, newEnd, seg.Subtitles))
                            addedSegmentCount += 1
                        Next
                        index += addedSegmentCount
                    End If
                    ' The offset grows even for chapters skipped for lack of an SRT, so later
                    ' chapters stay aligned with the video.
                    offset += srtInfo.ChapterDuration
                Next

                'Save the merged document
                docOut.Save(outputSrtFile)
                merged = True
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return merged
    End Function
End Class
End Namespace
