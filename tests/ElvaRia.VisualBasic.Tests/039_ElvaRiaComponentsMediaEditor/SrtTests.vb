Imports System.Collections.Specialized
Imports System.IO
Imports ElvaRia.Components.MediaEditor.Srt
Imports Xunit

Namespace MediaEditorTests

    Public Class SrtTests
        Implements IDisposable

        Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "t039srt_" & Guid.NewGuid().ToString("N"))

        Public Sub New()
            Directory.CreateDirectory(_dir)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(_dir, True)
        End Sub

        Private Function WriteSrt(name As String, ParamArray lines As String()) As String
            Dim file As String = Path.Combine(_dir, name)
            System.IO.File.WriteAllLines(file, lines)
            Return file
        End Function

        Private Shared Function Times(doc As SrtDocument) As String()
            Return doc.Segments.Select(Function(s) s.StartTime.TotalSeconds & "-" & s.EndTime.TotalSeconds).ToArray()
        End Function

        <Fact>
        Public Sub Document_LoadSaveRoundTrip_RenumbersAndFindsSubtitles()
            Dim doc As New SrtDocument()
            doc.Load(WriteSrt("a.srt", "1", "00:00:01,500 --> 00:00:03,000", "Hello", "second line", "", "7", "00:01:00,000 --> 00:01:02,250", "Bye"))

            Assert.Equal({"1.5-3", "60-62.25"}, Times(doc))
            Assert.Equal({"Hello", "second line"}, doc.Segments(0).Subtitles.Cast(Of String)())
            Assert.True(doc.HasSubtitle(TimeSpan.FromSeconds(2.5), TimeSpan.FromSeconds(10)))
            Assert.False(doc.HasSubtitle(TimeSpan.FromSeconds(5), TimeSpan.FromSeconds(59)))
            Assert.Equal(9, doc.AddNewSegment(New SrtSegment(9, TimeSpan.FromMinutes(2), TimeSpan.FromMinutes(3), New StringCollection() From {"Later"})))

            Dim saved As String = Path.Combine(_dir, "saved.srt")
            doc.Save(saved)
            Dim lines As String() = File.ReadAllLines(saved)
            Assert.Equal({"1", "00:00:01,500  -->  00:00:03,000", "Hello", "second line", "", "2", "00:01:00,000  -->  00:01:02,250", "Bye", "", "3"}, lines.Take(10))

            Dim again As New SrtDocument()
            again.Load(saved)
            Assert.Equal({"1.5-3", "60-62.25", "120-180"}, Times(again))
            Assert.Equal({1, 2, 3}, again.Segments.Select(Function(s) s.Index))
        End Sub

        <Fact>
        Public Sub Reader_MalformedTimeLine_RaisesInvalidSrtFormatException()
            Using reader As New SrtFileReader(WriteSrt("bad.srt", "1", "00:00:01,000 --> 00:00:02,000", "ok", "", "2", "not a time", "text"))
                reader.Open()
                Assert.True(reader.Read())
                Assert.Equal("ok", reader.Current.Subtitles(0))

                Dim ex As InvalidSrtFormatException = Assert.Throws(Of InvalidSrtFormatException)(Function() reader.Read())
                Assert.Equal(5, ex.Line)
                Assert.Null(reader.Current)
            End Using
        End Sub

        <Fact>
        Public Sub Reader_TimesWithoutMilliseconds_AreRead()
            Using reader As New SrtFileReader(WriteSrt("whole.srt", "1", "00:00:01 --> 00:00:02,500", "hi"))
                reader.Open()
                Assert.True(reader.Read())
                Assert.Equal(TimeSpan.FromSeconds(1), reader.Current.StartTime)
                Assert.Equal(TimeSpan.FromSeconds(2.5), reader.Current.EndTime)
            End Using
        End Sub

        <Fact>
        Public Sub Stitcher_OffsetsEachChapterByTheDurationsBeforeIt()
            Dim q As New Queue(Of ChapterSrtInfo)
            q.Enqueue(New ChapterSrtInfo With {.ChapterDuration = 60, .SrtAvailable = True,
                      .SrtFilePath = WriteSrt("c1.srt", "1", "00:00:01,000 --> 00:00:02,000", "one", "", "2", "00:00:03,000 --> 00:00:04,000", "two")})
            q.Enqueue(New ChapterSrtInfo With {.ChapterDuration = 45, .SrtAvailable = False})
            q.Enqueue(New ChapterSrtInfo With {.ChapterDuration = 30, .SrtAvailable = True,
                      .SrtFilePath = WriteSrt("c3.srt", "1", "00:00:00,500 --> 00:00:01,500", "three")})

            Dim merged As String = Path.Combine(_dir, "merged.srt")
            Assert.True(New SrtStitcher().MergeSubtitles(q, merged))

            Dim doc As New SrtDocument()
            doc.Load(merged)
            Assert.Equal({"1-2", "3-4", "105.5-106.5"}, Times(doc))
            Assert.Equal({1, 2, 3}, doc.Segments.Select(Function(s) s.Index))
            Assert.Equal("three", doc.Segments(2).Subtitles(0))

            Assert.False(New SrtStitcher().MergeSubtitles(New Queue(Of ChapterSrtInfo), Path.Combine(_dir, "none.srt")))
            Assert.False(File.Exists(Path.Combine(_dir, "none.srt")))
        End Sub

        <Fact>
        Public Sub Slicer_Split_PutsSegmentsInThePartWhereTheyStart()
            Dim doc As New SrtDocument()
            doc.Load(WriteSrt("long.srt", "1", "00:00:01,000 --> 00:00:02,000", "a", "", "2", "00:00:22,000 --> 00:00:25,000", "crosses",
                              "", "3", "00:00:30,000 --> 00:00:31,000", "b", "", "4", "00:00:50,000 --> 00:00:51,000", "c"))

            Dim parts As SrtDocument() = SrtSlicer.Split(doc, {TimeSpan.FromSeconds(23), TimeSpan.FromSeconds(42)})

            Assert.Equal(3, parts.Length)
            Assert.Equal({"1-2", "22-25"}, Times(parts(0)))
            Assert.Equal({"7-8"}, Times(parts(1)))
            Assert.Equal({"8-9"}, Times(parts(2)))
        End Sub

        <Fact>
        Public Sub Slicer_Run_WritesOnlyTheDesiredParts()
            Dim source As String = WriteSrt("rec.srt", "1", "00:00:01,000 --> 00:00:02,000", "a", "", "2", "00:00:30,000 --> 00:00:31,000", "b", "", "3", "00:00:50,000 --> 00:00:51,000", "c")
            Dim first As String = Path.Combine(_dir, "part1.srt"), second As String = Path.Combine(_dir, "part2.srt")

            SrtSlicer.Run(source, {TimeSpan.FromSeconds(23).Ticks, TimeSpan.FromSeconds(42).Ticks}, {True, False, True}, {first, second})

            Dim doc1 As New SrtDocument(), doc2 As New SrtDocument()
            doc1.Load(first)
            doc2.Load(second)
            Assert.Equal({"1-2"}, Times(doc1))
            Assert.Equal({"8-9"}, Times(doc2))
            Assert.Equal("c", doc2.Segments(0).Subtitles(0))
        End Sub

    End Class

End Namespace
