' Decides which chapters of a video have subtitles by walking the segments of a subtitle file and
' a chapter list together, both in time order. TimePointsToChapters turns sorted tick points into
' chapters. The last chapter is open-ended, with TimeSpan.MaxValue as its duration. IsInChapter
' compares one segment with one chapter and says which side to advance, and HasSubtitles moves the
' reader and the chapter index by that answer.
Option Strict On
Option Explicit On

Namespace Srt
    Public Class SrtUtilities
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Determine which chapter the given segment belong.
        ''' </summary>
        ''' <param name="segment">The segment to be checked.</param>
        ''' <param name="chapter">The last chapter we have checked.</param>
        ''' <returns>0 -- chapter is the result<br />
        ''' -1 -- segment starts before the chapter, need to read the next segment.<br />
        ''' 1 -- segment is after the chapter, need to find the next chapter.
        ''' </returns>
        Shared Function IsInChapter(ByVal segment As SrtSegment, ByVal chapter As Chapter) As Integer
            If segment Is Nothing Then
                Return 1
            End If

            ' Only the segment's start time counts, and the chapter end is inclusive. Example: for
            ' a chapter at 10 s lasting 5 s, a start of 10 s or 15 s gives 0, 8 s gives -1 and 16
            ' s gives 1.
            If segment.StartTime >= chapter.StartTime Then
                ' OrElse skips the addition for the open-ended chapter, where StartTime + MaxValue
                ' would overflow.
                If chapter.Duration.Equals(TimeSpan.MaxValue) OrElse segment.StartTime <= chapter.StartTime + chapter.Duration Then
                    Return 0
                End If
            End If

            If segment.StartTime < chapter.StartTime Then
                Return -1
            End If

            Return 1
        End Function

        Shared Function TimePointsToChapters(ByVal timePoints As Long()) As Chapter()
            ' VB sizes an array by its upper bound, so n points give n + 1 chapters. Example:
            ' points {100, 250} in ticks give chapters starting at 0 (100 ticks long), 100 (150
            ' long) and 250 (open-ended). An empty array gives one open-ended chapter from zero.
            Dim result(timePoints.Length) As Chapter

            For i As Integer = 0 To timePoints.Length
                Dim c As Chapter = Nothing

                If i = 0 Then
                    c.StartTime = TimeSpan.Zero
                Else
                    c.StartTime = New TimeSpan(timePoints(i - 1))
                End If

                If i = timePoints.Length Then
                    c.Duration = TimeSpan.MaxValue
                ElseIf i = 0 Then
                    c.Duration = New TimeSpan(timePoints(0))
                Else
                    c.Duration = New TimeSpan(timePoints(i) - timePoints(i - 1))
                End If

                result(i) = c
            Next

            Return result
        End Function

        Shared Function HasSubtitles(ByVal filename As String, ByVal chapters As Chapter()) As Boolean()
            Dim hasSubtitle(chapters.Length - 1) As Boolean

            For i As Integer = 0 To hasSubtitle.Length - 1
                hasSubtitle(i) = False
            Next

            ' With no file on disk, every chapter stays False.
            If New System.IO.FileInfo(filename).Exists Then
                Dim s As New SrtFileReader(filename)

                Try
                    s.Open()
                    Dim index As Integer = 0
                    s.Read()

                    ' This is a merge of two ordered sequences. -1 reads the next segment and 1
                    ' moves to the next chapter. 0 marks the chapter and moves on without reading,
                    ' so the same segment is also tried against the next chapter. Chapters not
                    ' reached before segments run out stay False.
                    While s.Current IsNot Nothing And index < chapters.Length
                        Select Case IsInChapter(s.Current, chapters(index))
                            Case -1
                                s.Read()
                            Case 0
                                hasSubtitle(index) = True
                                index += 1

                                If index = chapters.Length Then
                                    Exit While
                                End If
                            Case 1
                                index += 1
                        End Select
                    End While
                Finally
                    s.Close()
                End Try
            End If

            Return hasSubtitle
        End Function

        Shared Function HasSubtitles(ByVal filename As String, ByVal reftimes As Long()) As Boolean()
            Dim chapters As Chapter() = TimePointsToChapters(reftimes)
            Return HasSubtitles(filename, chapters)
        End Function

    End Class

End Namespace
