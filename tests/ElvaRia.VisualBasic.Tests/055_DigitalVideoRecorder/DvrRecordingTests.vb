Imports System.IO
Imports System.Windows.Forms
Imports DigitalVideoRecorder
Imports ElvaRiaPackageUtil
Imports OBLETRA.Utility
Imports Xunit

Namespace DigitalVideoRecorderTests

    ''' <summary>055 (b): a recording's way through the edit queue, chapter editor, optimising, import and publishing.</summary>
    <Collection("ElvaRia registry")>
    Public Class DvrRecordingTests

        <Fact>
        Public Sub EditQueue_ListsTheRecordingBuildsItsMpegIndexAndRefusesItTwice()
            Using dvr As New DvrScope()
                Dim clip As String = Media.Make(Path.Combine(dvr.Dir, "show.ts"), "-f mpegts")
                Dim handle = dvr.Form.Handle
                Assert.True(dvr.Form.addVideoFileToEditQueue("External", clip, "Show", False, True, Date.MinValue))
                Assert.True(System.IO.File.Exists(Path.Combine(dvr.Capture, "show.edit")))
                Assert.Single(dvr.Get(Of ListView)("step2ListView").Items)
                Assert.True(DvrScope.Pump(Function() dvr.Get(Of Label)("optimisationStatusLabel").Text = "Ready..."))
                Assert.Contains(vbTab, System.IO.File.ReadAllText(clip & ".inx"))
                Assert.False(dvr.Form.addVideoFileToEditQueue("External", clip, "Show", False, True, Date.MinValue))
                Assert.Contains(dvr.Boxes, Function(t) t.StartsWith("ElvaRia Digital Video Recorder detected the same video file has existed already."))
            End Using
        End Sub

        <Fact>
        Public Sub AutoSegmentDialog_TakesFiveMinutesForAnIntervalBelowZero()
            Using dvr As New DvrScope(), dialog As New AutoSegmentForm(0, 0)
                dvr.Get(Of TextBox)("autoInsertSecondsTextBox", dialog).Text = "-30"
                dvr.Call("AutoInsertSplits", {}, dialog)
                Assert.Equal(300, dialog.SplitEverySeconds)
            End Using
        End Sub

        <Fact>
        Public Sub ChapterEditor_SplitsEveryTwoSecondsAndSavesTheChaptersForOptimising()
            Using dvr As New DvrScope()
                Dim clip As String = Media.Make(Path.Combine(dvr.Capture, "show.ts"), "-f mpegts")
                Using editor As New VideoEditFormForDirectShow(dvr.Dir & "\", 1, 1)
                    Assert.True(editor.LoadMovie(clip, 1, Nothing))
                    editor.Show()
                    dvr.Call("AutoInsertSplits", {clip, 2L}, editor)
                    Assert.Equal(2, dvr.Get(Of ListView)("ListViewChapterSplitTimes", editor).Items.Count)
                    dvr.Get(Of TextBox)("txtTitle", editor).Text = "Show"
                    Dim rating As ComboBox = dvr.Get(Of ComboBox)("cmbRating", editor)
                    If rating.Enabled Then rating.SelectedIndex = 1
                    dvr.Call("ButtonSaveChapters_Click", {Nothing, EventArgs.Empty}, editor)
                    Assert.StartsWith("0|20000000|", editor.CVOptimiseQueue.SplitRefTimePoints)
                    Assert.Equal("1|1", editor.CVOptimiseQueue.RequiredChapters)
                End Using
                Dim saved As ElvaRia.Components.MediaEditor.MediaInfo = VideoEditFormForDirectShow.GetMediaInfo(Path.Combine(dvr.Capture, "show.chapterization.xml"))
                Assert.Equal({0.0, 2.0}, saved.Chapters.Cast(Of ElvaRia.Components.MediaEditor.MediaChapter)().Select(Function(c) c.StartTime.TotalSeconds))
            End Using
        End Sub

        <Fact>
        Public Sub AutoChapters_QueueATunerRecordingForOptimisingWithItsLength()
            Using dvr As New DvrScope()
                Media.Make(Path.Combine(dvr.Capture, "Tuner1", "T1_show.wtv"), "-f mpegts")
                ' Another video's name that begins "T1_show(" gives no number to follow.
                For Each name As String In {"T1_show.add", "T1_show(Late).add"}
                    System.IO.File.WriteAllText(Path.Combine(dvr.Capture, name), "")
                Next
                Dim handle = dvr.Form.Handle
                Dim recording As New TunerScheduleItem With {.m_tuner = New OBLETRA.TunerConfig.Tuner With {.Action = OBLETRA.TunerActions.START_CAPTURE_SCHEDULE, .OutputFile = "T1_show.wtv"}, .tunerFriendlyID = 1}
                dvr.Call("autoChapterEdit", {recording, 1})
                dvr.Call("populateOptimiseListView", {})
                Dim queued As TunerOptimiseItem = CType(dvr.Get(Of ListView)("step3ListView").Items.Cast(Of ListViewItem)().Single().Tag, TunerOptimiseItem)
                Assert.Equal("T1_show.wtv", queued.Item.Filename)
                Assert.Equal("T1_show(1)", queued.Item.ID)
                Assert.NotEqual("0|0", queued.Item.SplitRefTimePoints)
            End Using
        End Sub

        <Fact>
        Public Sub ChapterEditor_NumbersTheAddFileAfterTheHighestOneInAFolderWithParentheses()
            Using dvr As New DvrScope()
                Dim folder As String = Path.Combine(dvr.Dir, "Rec (TV)") & Path.DirectorySeparatorChar
                Dim clip As String = Media.Make(folder & "show.ts", "-f mpegts")
                Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\ElvaRia\ElvaRia Library")
                    key.SetValue(CaptureAndConvert.Constants.REG_CaptureFolder, folder)
                End Using
                ' Another video's "show(Late).add" alone gives no number to follow; then "show(10)" is the highest.
                For Each round In {({"show.add", "show(Late).add"}, "show(1)"), ({"show(9).add", "show(10).add"}, "show(11)")}
                    For Each name As String In round.Item1
                        System.IO.File.WriteAllText(folder & name, "")
                    Next
                    Using editor As New VideoEditFormForDirectShow(dvr.Dir & "\", 1, 1)
                        Assert.True(editor.LoadMovie(clip, 1, Nothing))
                        editor.Show()
                        dvr.Get(Of TextBox)("txtTitle", editor).Text = "Show"
                        Dim rating As ComboBox = dvr.Get(Of ComboBox)("cmbRating", editor)
                        If rating.Enabled Then rating.SelectedIndex = 1
                        dvr.Call("ButtonSaveChapters_Click", {Nothing, EventArgs.Empty}, editor)
                        Assert.Equal(round.Item2, editor.CVOptimiseQueue.ID)
                    End Using
                Next
            End Using
        End Sub

        <Fact>
        Public Sub Publish_MovesTheEncryptedChaptersAndTheirPackageIntoTheSharedFolder()
            Using dvr As New DvrScope()
                Dim one As String = Media.Make(Path.Combine(dvr.Capture, "one.mp4"), "-c:v mpeg4 -c:a aac", 2)
                Dim two As String = Media.Make(Path.Combine(dvr.Capture, "two.mp4"), "-c:v mpeg4 -c:a aac", 2)
                Dim item As New XmlDVROptimise.QItem With {.Title = "Show", .Series = "S1", .Rating = "", .BroadcastDate = ""}
                Dim added As ElvaRia.Components.CommonFolder.CLKAddedEventArgs = Nothing
                ElvaRia.Components.CommonFolder.RemoteService.Instance.InitializeService()
                AddHandler ElvaRia.Components.CommonFolder.RemoteService.Instance.Added, Sub(s, e) added = e
                dvr.Call("MoveToSharedFolder", {New String() {one, two}, New String() {"One", "Two"}, Nothing, TunerOptimiseItem.TranscodeMode.Video, item})
                Dim folder As String = Path.Combine(dvr.Dir, "Data", "Shared", ElvaRia.Components.CommonFolder.DVRFolder.Instance.Path, "Show")
                Assert.Equal({"one.mp4", "two.mp4"}, Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
                Assert.False(System.IO.File.Exists(one))
                Dim package As String = System.IO.File.ReadAllText(folder & ".xml")
                Assert.Contains("One", package)
                Assert.Contains("Show\two.mp4", package)
                Assert.True(DvrScope.Pump(Function() added IsNot Nothing))
                ElvaRia.Components.CommonFolder.RemoteService.Instance.UninitalizeSerivce()
                Assert.Equal("Show.xml", added.FileName)
            End Using
        End Sub

        <Fact>
        Public Sub Import_OffersARetryWhenTheLibraryDatabaseCannotBeOpenedAndKeepsTheFile()
            Using dvr As New DvrScope()
                Dim clip As String = Media.Make(Path.Combine(dvr.Dir, "show.ts"), "-f mpegts")
                Dim import As New SplitObjectForMultipleCaptureDevices("Show", 0, dvr.Dir & "\", Path.Combine(dvr.Dir, "ElvaRia.mdb"), clip, {clip}, {"One"}, "")
                Assert.False(import.ImportVideo(0))
                Assert.Contains(dvr.Boxes, Function(t) t.StartsWith("The ElvaRia Digital Video Recorder was not able to import the selected video"))
                Assert.True(System.IO.File.Exists(clip))
                Assert.False(Directory.Exists(Path.Combine(dvr.Dir, "Files")))
            End Using
        End Sub

        <Fact>
        Public Sub Transcoder_TranscodesASilentEditAndReportsThePackage()
            Using dvr As New DvrScope()
                Dim temp As String = DVRVideoTranscoder.GenerateOutputFilePath(".srt")
                Assert.Matches("^[0-9a-f]{32}\.srt$", Path.GetFileName(temp))
                Assert.True(Directory.Exists(Path.GetDirectoryName(temp)))
                Dim clip As String = Media.Make(Path.Combine(dvr.Dir, "show.ts"), "-f mpegts")
                Dim transcoder As New DVRVideoTranscoder(New ClkPackage(), dvr.Dir & "\", clip, Nothing)
                Dim result As ClkPackage = Nothing
                Dim failure As String = Nothing
                Dim chapterMade As Boolean = False
                ' The transcoder removes its outputs once the handler (the library import) returns.
                AddHandler transcoder.TranscodingCompleted, Sub(source, package, progress)
                                                                chapterMade = System.IO.File.Exists(package.Chapters.Single().Path)
                                                                result = package
                                                            End Sub
                AddHandler transcoder.TranscodingError, Sub(message) failure = message
                Assert.Equal(0, transcoder.BeginEditVideo("Show", 1, True, True))
                transcoder.BeginOptimizeVideo(False)
                Assert.True(DvrScope.Pump(Function() result IsNot Nothing OrElse failure IsNot Nothing, 60))
                Assert.Null(failure)
                Assert.Equal("Show", result.Title)
                Assert.True(chapterMade)
            End Using
        End Sub

        <Fact>
        Public Sub DvbSubtitles_AreExtractedFromTheRecordingToSrt()
            Using dvr As New DvrScope()
                Dim cues As String = Path.Combine(dvr.Dir, "cues.srt")
                System.IO.File.WriteAllText(cues, "1" & vbLf & "00:00:01,000 --> 00:00:02,000" & vbLf & "hello viewers" & vbLf & vbLf)
                Dim recording As String = Media.Make(Path.Combine(dvr.Dir, "rec.wtv"), "-i """ & cues & """ -map 0:v -map 1:a -map 2:s -c:s srt -f matroska")
                Dim converter As New DVBWTV2SRT With {.InputWTVFileFullPath = recording, .OutputSRTFileFullPath = Path.Combine(dvr.Dir, "out", "rec.srt"), .SplicePoints = {}, .DesiredChapters = {True}}
                converter.Init()
                converter.Start()
                Assert.Contains("hello viewers", System.IO.File.ReadAllText(Directory.GetFiles(Path.Combine(dvr.Dir, "out"), "*.srt").Single()))
            End Using
        End Sub

        <Fact>
        Public Sub DvbSubtitles_StartReportsTheFailureOfARecordingWithoutSubtitles()
            Using dvr As New DvrScope()
                Dim recording As String = Media.Make(Path.Combine(dvr.Dir, "rec.wtv"), "-f matroska")
                Dim converter As New DVBWTV2SRT With {.InputWTVFileFullPath = recording, .OutputSRTFileFullPath = Path.Combine(dvr.Dir, "out", "rec.srt"), .SplicePoints = {}, .DesiredChapters = {True}}
                converter.Init()
                Assert.ThrowsAny(Of Exception)(Sub() converter.Start())
            End Using
        End Sub

    End Class

End Namespace
