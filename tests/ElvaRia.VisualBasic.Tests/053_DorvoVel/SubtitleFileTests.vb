Imports System.IO
Imports DorvoVel
Imports Xunit

Namespace DorvoVelTests

    Public Class SubtitleFileTests

        Private Shared Function Load(path As String) As FileController
            Dim fc As New FileController()
            fc.SubtitleData = New CvSubtitleSet()
            fc.SourceSubtitleFilePath = path
            fc.LoadCurrentSubtitleData()
            Return fc
        End Function

        Private Shared Function Row(fc As FileController, i As Integer) As CvSubtitleSet.CvSubtitleItemRow
            Return CType(fc.SubtitleData.CvSubtitleItem.Rows(i), CvSubtitleSet.CvSubtitleItemRow)
        End Function

        <Fact>
        Public Sub LoadEditSaveAndReload_KeepsCues()
            Dim dir As String = Path.Combine(Path.GetTempPath(), "dv53_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir)
            Try
                Dim src As String = Path.Combine(dir, "a.srt")
                ' The last cue has no trailing blank line.
                File.WriteAllText(src, "1" & vbCrLf & "00:00:01,000 --> 00:00:03,500" & vbCrLf & "Hello" & vbCrLf & "there" & vbCrLf & vbCrLf &
                                  "2" & vbCrLf & "00:00:04,000 --> 00:00:06,000" & vbCrLf & "World")
                Dim fc As FileController = Load(src)
                Assert.Equal(2, fc.SubtitleData.CvSubtitleItem.Rows.Count)
                Assert.Equal(TimeSpan.FromSeconds(1).Ticks, Row(fc, 0).StartTime)
                Assert.Equal(TimeSpan.FromSeconds(3.5).Ticks, Row(fc, 0).EndTime)
                Assert.Equal("World", Row(fc, 1).Content)
                Assert.False(fc.SubtitleDataChanged())

                Row(fc, 1).Content = "Changed"
                Assert.True(fc.SubtitleDataChanged())

                Dim dst As String = Path.Combine(dir, "b.srt")
                fc.SaveCurrentSubtitleData(dst)
                Assert.Contains("00:00:01,000 --> 00:00:03,500", File.ReadAllText(dst))

                Dim again As FileController = Load(dst)
                Assert.Equal(2, again.SubtitleData.CvSubtitleItem.Rows.Count)
                Assert.Equal(Row(fc, 0).Content, Row(again, 0).Content)
                Assert.Equal(TimeSpan.FromSeconds(4).Ticks, Row(again, 1).StartTime)
                Assert.Equal("Changed", Row(again, 1).Content)
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub Load_ReadsTheSameTimesWhereTheCultureGroupsDigitsWithADot()
            Dim dir As String = Path.Combine(Path.GetTempPath(), "dv53_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir)
            Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            Try
                File.WriteAllText(Path.Combine(dir, "a.srt"), "1" & vbCrLf & "00:00:01,500 --> 00:00:03,250" & vbCrLf & "Hallo" & vbCrLf)
                Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                Dim fc As FileController = Load(Path.Combine(dir, "a.srt"))
                Assert.Equal(TimeSpan.FromSeconds(1.5).Ticks, Row(fc, 0).StartTime)
                Assert.Equal(TimeSpan.FromSeconds(3.25).Ticks, Row(fc, 0).EndTime)
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = culture
                Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub SaveThatFails_LeavesTheDataChanged()
            Dim dir As String = Path.Combine(Path.GetTempPath(), "dv53_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir)
            Try
                File.WriteAllText(Path.Combine(dir, "a.srt"), "1" & vbCrLf & "00:00:01,000 --> 00:00:02,000" & vbCrLf & "A" & vbCrLf)
                Dim fc As FileController = Load(Path.Combine(dir, "a.srt"))
                Row(fc, 0).Content = "Changed"
                ' The destination's folder cannot be made: a file has its name.
                fc.SaveCurrentSubtitleData(Path.Combine(dir, "a.srt", "b.srt"))
                Assert.True(fc.SubtitleDataChanged())
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub ImportAppendsCuesAndNewFileClearsThem_ABadTimeReadsAsZero()
            Dim dir As String = Path.Combine(Path.GetTempPath(), "dv53_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir)
            Try
                File.WriteAllText(Path.Combine(dir, "a.srt"), "1" & vbCrLf & "00:00:01,000 --> 00:00:02,000" & vbCrLf & "A" & vbCrLf)
                File.WriteAllText(Path.Combine(dir, "b.srt"), "1" & vbCrLf & "xx --> 00:00:04,000" & vbCrLf & "B" & vbCrLf)
                Dim fc As FileController = Load(Path.Combine(dir, "a.srt"))
                fc.AppendSubtitleData(Path.Combine(dir, "b.srt"))
                Assert.Equal(2, fc.SubtitleData.CvSubtitleItem.Rows.Count)
                Assert.Equal(0L, Row(fc, 1).StartTime)
                Assert.Equal(TimeSpan.FromSeconds(4).Ticks, Row(fc, 1).EndTime)
                Assert.True(fc.SubtitleDataChanged())

                fc.ClearSubtitleData()
                Assert.Equal(0, fc.SubtitleData.CvSubtitleItem.Rows.Count)
                Assert.Equal("", fc.SourceSubtitleFilePath)
                Assert.False(fc.SubtitleDataChanged())
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
