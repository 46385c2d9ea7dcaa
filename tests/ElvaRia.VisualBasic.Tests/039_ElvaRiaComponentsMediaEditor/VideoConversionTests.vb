Imports System.ComponentModel.Design
Imports System.IO
Imports System.Threading
Imports CaptureAndConvert
Imports ElvaRia.Components.MediaEditor
Imports ElvaRia.Components.MediaEditor.VideoConversion
Imports System.Drawing
Imports System.Windows.Forms
Imports Xunit

Namespace MediaEditorTests

    ''' <summary>
    ''' Conversions run on the CaptureAndConvert stand-in, which hands them to Debian's ffmpeg.
    ''' Builders read the server profile from the registry, so these tests share its collection.
    ''' </summary>
    <Collection("ElvaRia registry")>
    Public Class VideoConversionTests
        Implements IDisposable

        Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "t039conv_" & Guid.NewGuid().ToString("N"))

        Public Sub New()
            Directory.CreateDirectory(_dir)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(_dir, True)
        End Sub

        ''' <summary>
        ''' A test picture with a tone, written by ffmpeg in the container the name's extension
        ''' (or format) asks for.
        ''' </summary>
        Private Function MakeMedia(name As String, seconds As Integer, Optional format As String = "mpeg") As String
            Dim file As String = Path.Combine(_dir, name)
            Using p As Process = Process.Start(New ProcessStartInfo("ffmpeg.exe", String.Format(
                "-v error -y -f lavfi -i testsrc=size=320x240:rate=25 -f lavfi -i sine=frequency=440 -t {0} -c:v mpeg2video -c:a mp2 -f {1} ""{2}""", seconds, format, file)) With {.UseShellExecute = False})
                Assert.True(p.WaitForExit(60000))
                Assert.Equal(0, p.ExitCode)
            End Using
            Return file
        End Function

        Private Function NewContext(strategy As ConversionStrategy, source As String, splitPoints As Long(), enabled As Boolean()) As ConversionContext
            Return New ConversionContext With {.Strategy = strategy, .ApplicationSource = ApplicationSource.DVR, .SourceFileNames = {source},
                                               .UseFrame = False, .SplitPoints = splitPoints, .EnabledSegments = enabled, .TargetDirectory = _dir}
        End Function

        ''' <summary>
        ''' Any object with Minimum, Maximum and Value can watch a ProgressMonitorContainer.
        ''' </summary>
        Public Class ProgressRecorder
            Public Property Minimum As Integer
            Public Property Maximum As Integer
            Public Values As New List(Of Integer)
            Public Property Value As Integer
                Get
                    SyncLock Values
                        Return If(Values.Count = 0, 0, Values.Last())
                    End SyncLock
                End Get
                Set(v As Integer)
                    SyncLock Values
                        Values.Add(v)
                    End SyncLock
                End Set
            End Property
        End Class

        Private Shared Sub WaitFor(condition As Func(Of Boolean))
            Dim until As DateTime = DateTime.Now.AddSeconds(10)
            While Not condition() AndAlso DateTime.Now < until
                Thread.Sleep(50)
            End While
        End Sub

        <Theory>
        <InlineData(ConversionStrategy.Audio, "rec.wtv", "SimpleGraphVideoConverter", ".mp4")>
        <InlineData(ConversionStrategy.MP3, "rec.wtv", "MP3Concatenator", Nothing)>
        <InlineData(ConversionStrategy.MP3, "rec.mpg", "SimpleGraphVideoConverter", ".mp3")>
        <InlineData(ConversionStrategy.CompressChapters, "rec.ts", "SimpleGraphVideoConverter", ".mp4")>
        <InlineData(ConversionStrategy.Wmv, "clip.WMV", "CompositeWMVConverter", Nothing)>
        <InlineData(ConversionStrategy.SpeedUp, "clip.avi", "SimpleGraphVideoConverter", ".wmv")>
        <InlineData(ConversionStrategy.Avi Or ConversionStrategy.SafeMode, "rec.dvr-ms", "Dvrms2AviSafeModeConverter", Nothing)>
        <InlineData(ConversionStrategy.Avi, "rec.DVR-MS", "Dvrms2AviConverter", Nothing)>
        <InlineData(ConversionStrategy.Avi, "rec.ts", "Ts2AviConverter", Nothing)>
        <InlineData(ConversionStrategy.Avi Or ConversionStrategy.SafeMode, "rec.mpg", "SimpleGraphVideoConverter", ".avi")>
        <InlineData(ConversionStrategy.SRT, "rec.wtv", "SimpleGraphVideoConverter", ".srt")>
        <InlineData(ConversionStrategy.SUB, "rec.ts", "SimpleGraphVideoConverter", ".sub")>
        Public Sub Factory_PicksTheFirstBuilderForStrategyAndExtension(strategy As ConversionStrategy, source As String, converter As String, extension As String)
            Dim context As ConversionContext = NewContext(strategy, Path.Combine(_dir, source), New Long() {}, {True})
            If converter = "CompositeWMVConverter" Then context.SetValue("Profile", Path.Combine(_dir, "given.prx"))

            Using result As IVideoConverter = VideoConverterFactory.CreateConverter(context)
                Assert.Equal(converter, result.GetType().Name)
                If extension IsNot Nothing Then Assert.Equal(extension, DirectCast(result, SimpleGraphVideoConverter).Graph.TargetFileExtension)
            End Using
        End Sub

        <Fact>
        Public Sub Mp4ForCamtasia_WithoutAnEncoder_FallsBackToHaali()
            Dim context As ConversionContext = NewContext(ConversionStrategy.Mp4, Path.Combine(_dir, "screen.avi"), New Long() {}, {True})
            context.ApplicationSource = ApplicationSource.Camtasia

            Using converter As IVideoConverter = VideoConverterFactory.CreateConverter(context)
                Assert.Equal(H264Encoder.Haali, DirectCast(converter, SimpleGraphVideoConverter).Graph.H264EncoderInUse)
            End Using
        End Sub

        <Fact>
        Public Sub Factory_WithoutABuilder_ThrowsApplicationException()
            Dim ex As ApplicationException = Assert.Throws(Of ApplicationException)(
                Function() VideoConverterFactory.CreateConverter(NewContext(ConversionStrategy.Undefined, "rec.ts", New Long() {}, {True})))
            Assert.Equal("Cannot create convert graph for rec.ts with Undefined mode", ex.Message)

            ' The MP4 builder leaves contexts that name a profile file to later builders, and none takes them.
            Dim named As ConversionContext = NewContext(ConversionStrategy.Mp4, "rec.ts", New Long() {}, {True})
            named.SetValue("Profile", "server.prx")
            Assert.Throws(Of ApplicationException)(Function() VideoConverterFactory.CreateConverter(named))
        End Sub

        <Theory>
        <InlineData(ConversionStrategy.Avi, "one.dvr-ms", "mpeg")>
        <InlineData(ConversionStrategy.MP3, "one.wtv", "wtv")>
        Public Sub OneChapterRun_ReportsItsInputAndNoAbort(strategy As ConversionStrategy, name As String, format As String)
            Dim source As String = MakeMedia(name, 1, format)
            Dim context As ConversionContext = NewContext(strategy, source, New Long() {}, {True})
            context.Captions = {"one"}

            Using converter As IVideoConverter = VideoConverterFactory.CreateConverter(context)
                converter.Run(New ServiceContainer())

                Assert.False(converter.Aborted)
                Assert.Equal(source, converter.InputFile)
            End Using
        End Sub

        <Fact>
        Public Sub CompressChapters_WritesOneMp4PerEnabledChapter_AndReportsProgress()
            Dim source As String = MakeMedia("recording.mpg", 3)
            Dim context As ConversionContext = NewContext(ConversionStrategy.CompressChapters, source,
                                                          {TimeSpan.FromSeconds(1).Ticks, TimeSpan.FromSeconds(2).Ticks}, {True, False, True})
            Dim recorder As New ProgressRecorder()
            Dim progress As New ProgressMonitorContainer()
            progress.AddMoniter(recorder)
            Dim services As New ServiceContainer()
            services.AddService(GetType(IProgressMonitor), progress)

            Using converter As IVideoConverter = VideoConverterFactory.CreateConverter(context)
                converter.Run(services)
                WaitFor(Function() recorder.Value = 100)

                Assert.False(converter.HasError)
                Assert.False(converter.Aborted)
                Assert.Equal({Path.Combine(_dir, "recording_1.mp4"), Path.Combine(_dir, "recording_2.mp4")}, converter.OutputFileNames)
                Assert.All(converter.OutputFileNames, Sub(f) Assert.True(New FileInfo(f).Length > 0))
                Assert.Equal(100, recorder.Maximum)
                Assert.Equal(100, recorder.Value)
            End Using
        End Sub

        <Fact>
        Public Sub Dvrms2Avi_TranscodesThenSplitsChapters_ShowingEachStep()
            Dim source As String = MakeMedia("show.dvr-ms", 2)
            Dim statusLabel As New Label()
            Dim statuses As New List(Of String)
            AddHandler statusLabel.TextChanged, Sub() statuses.Add(statusLabel.Text)
            Dim services As New ServiceContainer()
            services.AddService(GetType(IStatusBarService), New LabelStatusBarService(statusLabel) With {.MessageFormat = "{0}.."})
            Dim progress As New ProgressMonitorContainer()
            progress.AddMoniter(New ProgressRecorder())
            services.AddService(GetType(IProgressMonitor), progress)

            Using converter As IVideoConverter = VideoConverterFactory.CreateConverter(NewContext(ConversionStrategy.Avi, source, {TimeSpan.FromSeconds(1).Ticks}, {True, True}))
                converter.Run(services)

                Assert.Equal({"Transcoding dvr-ms to avi...", "Transcoding avi to avi..."}, statuses)
                Assert.Equal(2, converter.OutputFileNames.Length)
                Assert.All(converter.OutputFileNames, Sub(f) Assert.Equal(".avi", Path.GetExtension(f)))
                Assert.All(converter.OutputFileNames, Sub(f) Assert.True(File.Exists(f)))
                ' Only the source and the two chapters remain: the whole-recording avi of the first pass is deleted.
                Assert.Equal(3, Directory.GetFiles(_dir).Length)
            End Using
        End Sub

        <Fact>
        Public Sub Mp3FromWtv_JoinsTheChaptersOfAVirtualChapter()
            Dim context As ConversionContext = NewContext(ConversionStrategy.MP3, MakeMedia("rec.wtv", 3, "wtv"),
                                                          {TimeSpan.FromSeconds(1).Ticks, TimeSpan.FromSeconds(2).Ticks}, {True, True, True})
            context.Captions = {"a", "b", "c"}
            context.VirtualChapters = {"Story", "", "Story"}

            Using converter As IVideoConverter = VideoConverterFactory.CreateConverter(context)
                converter.Run(New ServiceContainer())

                Assert.Equal({Path.Combine(_dir, "Story.mp3"), Path.Combine(_dir, "b.mp3")}, converter.OutputFileNames)
                ' The parts that were joined are deleted.
                Assert.False(File.Exists(Path.Combine(_dir, "a.mp3")))
                Assert.False(File.Exists(Path.Combine(_dir, "c.mp3")))
            End Using
        End Sub

        <Fact>
        Public Sub Ts2Avi_BuildsTheIndexFirst()
            Dim source As String = MakeMedia("capture.ts", 1, "mpegts")
            Dim context As ConversionContext = NewContext(ConversionStrategy.Avi, source, New Long() {}, {True})
            context.IndexPath = Path.Combine(_dir, "index")
            Directory.CreateDirectory(context.IndexPath)

            Using converter As IVideoConverter = VideoConverterFactory.CreateConverter(context)
                converter.Run(New ServiceContainer())

                Assert.Equal({Path.Combine(_dir, "capture.avi")}, converter.OutputFileNames)
                Dim index As String() = File.ReadAllLines(Path.Combine(context.IndexPath, "capture.ts.inx"))
                Assert.NotEmpty(index)
                Assert.Matches("^[0-9.]+\t[0-9]+$", index(0))
            End Using
        End Sub

        <Fact>
        Public Sub MpegIndex_MissingSource_Throws()
            Assert.Throws(Of RecorderException)(Sub() Call New MpegIndexBuilder(Path.Combine(_dir, "gone.ts"), _dir).Run(New ServiceContainer()))
        End Sub

        <Fact>
        Public Sub Stop_AbortsARunningConversion()
            Dim source As String = MakeMedia("long.mpg", 30)
            Dim converter As IVideoConverter = VideoConverterFactory.CreateConverter(NewContext(ConversionStrategy.Transcoding, source, New Long() {}, {True}))
            Dim progress As New StoppingMonitor(converter)
            Dim services As New ServiceContainer()
            services.AddService(GetType(IProgressMonitor), progress)

            Using converter
                converter.Run(services)

                Assert.True(progress.Stopped)
                Assert.True(converter.Aborted)
                Assert.False(converter.HasError)
            End Using
        End Sub

        ''' <summary>
        ''' Stops the conversion at its first progress step, as a user's Stop button would.
        ''' </summary>
        Private Class StoppingMonitor
            Implements IProgressMonitor

            Private ReadOnly _converter As IVideoConverter
            Public Stopped As Boolean

            Public Sub New(converter As IVideoConverter)
                _converter = converter
            End Sub

            Public Property Minimum As Integer Implements IProgressMonitor.Minimum
            Public Property Maximum As Integer Implements IProgressMonitor.Maximum
            Private _value As Integer
            Public Property Value As Integer Implements IProgressMonitor.Value
                Get
                    Return _value
                End Get
                Set(v As Integer)
                    _value = v
                    If v > 0 AndAlso Not Stopped Then
                        Stopped = True
                        _converter.Stop()
                    End If
                End Set
            End Property
        End Class

        <Fact>
        Public Sub MissingSource_RaisesFatalErrorWithTheCause()
            Dim errors As New List(Of Exception)
            Using converter As IVideoConverter = VideoConverterFactory.CreateConverter(NewContext(ConversionStrategy.Mp4, Path.Combine(_dir, "gone.mpg"), New Long() {}, {True}))
                AddHandler converter.FatalError, Sub(sender, e) errors.Add(DirectCast(e, EventArgWrapper).ex)
                converter.Run(New ServiceContainer())

                Assert.True(converter.HasError)
                Assert.True(converter.Aborted)
                Assert.IsType(Of RecorderException)(Assert.Single(errors))
            End Using
        End Sub

        <Theory>
        <InlineData(ConversionStrategy.Avi Or ConversionStrategy.SafeMode, "gone.dvr-ms")>
        <InlineData(ConversionStrategy.Avi, "gone.dvr-ms")>
        <InlineData(ConversionStrategy.MP3, "gone.wtv")>
        Public Sub MultiStepConverter_MissingSource_ReportsTheError(strategy As ConversionStrategy, name As String)
            Dim context As ConversionContext = NewContext(strategy, Path.Combine(_dir, name), New Long() {}, {True})
            context.Captions = {"gone"}
            Dim errors As New List(Of Exception)

            Using converter As IVideoConverter = VideoConverterFactory.CreateConverter(context)
                AddHandler converter.FatalError, Sub(sender, e) errors.Add(DirectCast(e, EventArgWrapper).ex)

                Assert.Throws(Of RecorderException)(Sub() converter.Run(New ServiceContainer()))
                Assert.True(converter.HasError)
                Assert.IsType(Of RecorderException)(Assert.Single(errors))
            End Using
        End Sub

    End Class

End Namespace
