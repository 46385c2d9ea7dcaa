Imports System.IO
Imports System.Reflection
Imports DorvoVel
Imports ElvaRia.Components.CommonFolder
Imports ElvaRiaPackageUtil
Imports Xunit

Namespace DorvoVelTests

    ''' <summary>
    ''' Library and CLK chapters. The process's CommandLineInfo (read once from the test host's arguments, which
    ''' hold no switches) is given the chapter the way -clk / -c would set it, and forgotten afterwards.
    ''' </summary>
    <Collection("ElvaRia registry")>
    Public Class LibraryTests

        Private Shared Function Member(name As String) As FieldInfo
            Return GetType(CommandLineInfo).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static)
        End Function

        <Fact>
        Public Sub ClkChapter_IsPickedByChecksumDecryptedAndTitled()
            Dim dir As String = Path.Combine(Path.GetTempPath(), "dv53k_" & Guid.NewGuid().ToString("N"))
            Dim dvr As String = Path.Combine(dir, "dvr")
            Directory.CreateDirectory(dvr)
            Try
                Dim clip As String = PlayerTests.MakeClip(dvr)
                Dim plain As Byte() = System.IO.File.ReadAllBytes(clip)
                Using crypto As New CvCrypto()
                    crypto.EncryptFile(clip)
                End Using
                Dim clk As New CLK() With {.Title = "Show"}
                clk.Chapters.Add(New CLKChapter() With {.Title = "Other", .Path = "none.mp4", .Checksum = "CD34"})
                clk.Chapters.Add(New CLKChapter() With {.Title = "Intro", .Path = "clip.mp4", .Checksum = "AB12"})
                clk.Save(Path.Combine(dvr, "show.clk"))

                Dim info As CommandLineInfo = CommandLineInfo.GetCommandLineInfo()
                GetType(CommandLineInfo).GetMethod("SetCLKRelatedPaths", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(info, {Path.Combine(dvr, "show.clk"), "ab12"})
                Assert.Equal(clip, info.SourceFilePath)
                Using files As New FileController()
                    Assert.Equal(plain, System.IO.File.ReadAllBytes(files.SourceVideoPath))
                    Assert.Equal(Path.Combine(dvr, "clip.srt"), files.SourceSubtitleFilePath)
                    Assert.True(files.IsRecordFromCLK())
                    Assert.False(files.RecordFromLibrary())
                    Assert.Equal({"Digital Video Recorder", "Show", "Intro"}, files.GetRecordTitle().ToArray())
                End Using
            Finally
                Member("hdlCmdInfo").SetValue(Nothing, Nothing)
                Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub LibraryChapter_ExportWritesItsSubtitleFileBacksItUpAndDeletesItOnceEmptied()
            Dim dir As String = Path.Combine(Path.GetTempPath(), "dv53l_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(Path.Combine(dir, "Subtitles"))
            Dim library As String = Path.Combine(dir, "Subtitles", "7.srt")
            Try
                Dim info As CommandLineInfo = CommandLineInfo.GetCommandLineInfo()
                Member("_chapterId").SetValue(info, 7)
                Member("strSrcLibSubtitleFilePath").SetValue(info, library)
                Member("strLibDbFilePath").SetValue(info, Path.Combine(dir, "CVDB.mdb"))
                Using files As New FileController()
                    files.SubtitleData = New CvSubtitleSet()
                    Dim row As CvSubtitleSet.CvSubtitleItemRow = files.SubtitleData.CvSubtitleItem.NewCvSubtitleItemRow()
                    row.StartTime = TimeSpan.FromSeconds(1).Ticks
                    row.EndTime = TimeSpan.FromSeconds(2).Ticks
                    row.Content = "cue"
                    files.SubtitleData.CvSubtitleItem.AddCvSubtitleItemRow(row)
                    Assert.True(files.RecordFromLibrary())

                    ' SubtitleAvailable goes to the library database through Jet, which Mono lacks: logged, the file is still written.
                    files.ExportCurrentSubtitleDataToLibrary()
                    Assert.Equal("1" & vbCrLf & "00:00:01,000 --> 00:00:02,000" & vbCrLf & "cue" & vbCrLf & vbCrLf, System.IO.File.ReadAllText(library).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf))
                    files.BackupCurrentRecordLibrarySubtitleData(Path.Combine(dir, "backup.srt"))
                    Assert.Equal(System.IO.File.ReadAllText(library), System.IO.File.ReadAllText(Path.Combine(dir, "backup.srt")))

                    ' With no cues left, the library's file goes; any other destination keeps its old content.
                    files.ClearSubtitleData()
                    files.SaveCurrentSubtitleData(Path.Combine(dir, "backup.srt"))
                    files.ExportCurrentSubtitleDataToLibrary()
                    Assert.False(System.IO.File.Exists(library))
                    Assert.True(System.IO.File.Exists(Path.Combine(dir, "backup.srt")))
                End Using
            Finally
                Member("hdlCmdInfo").SetValue(Nothing, Nothing)
                Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
