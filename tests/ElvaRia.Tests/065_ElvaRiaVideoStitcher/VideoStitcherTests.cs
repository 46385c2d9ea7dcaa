using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.VideoStitcher;
using Xunit;
using Stitcher = ElvaRia.VideoStitcher.VideoStitcher;

namespace ElvaRia.Tests.VideoStitcherPart
{
    public class VideoStitcherTests
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), "stitch" + Guid.NewGuid().ToString("N"));

        public VideoStitcherTests() { Directory.CreateDirectory(dir); }

        private static string Run(string exe, string args)
        {
            var p = Process.Start(new ProcessStartInfo(exe, args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
            p.ErrorDataReceived += (s, e) => { };
            p.BeginErrorReadLine();
            string output = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            return output;
        }

        // Two-second (or given) lavfi clip: h264/aac in MP4 unless told otherwise.
        private string Clip(string name, int seconds = 2, string size = "160x120", int rate = 44100, string vcodec = "libx264", bool audio = true)
        {
            string path = Path.Combine(dir, name);
            string audioInput = audio ? $"-f lavfi -i sine=sample_rate={rate} -c:a aac" : "";
            Run("ffmpeg.exe", $"-y -v error -f lavfi -i testsrc=size={size}:rate=25 {audioInput} -t {seconds} -c:v {vcodec} -pix_fmt yuv420p \"{path}\"");
            return path;
        }

        private static double Duration(string path)
        {
            string text = Run("ffprobe.exe", $"-v error -show_entries format=duration -of default=nw=1:nk=1 \"{path}\"");
            return double.Parse(text.Trim(), CultureInfo.InvariantCulture);
        }

        // Polls as 037's PerformVideoMerging does: until 100, or until GetProgress throws.
        private static int Finish(Stitcher stitcher)
        {
            for (int i = 0; i < 600 && stitcher.GetProgress() < 100; i++) Thread.Sleep(100);
            for (int i = 0; i < 600 && stitcher.IsRunning(); i++) Thread.Sleep(100);
            return stitcher.GetProgress();
        }

        [Fact]
        public void StitchJoinsTwoClipsIntoOneVideoOfTheirSummedLength()
        {
            var inputs = new List<string> { Clip("a.mp4", 2), Clip("it's.mp4", 3) };
            string output = Path.Combine(dir, "out.mp4");

            var stitcher = new Stitcher();
            stitcher.Stitch(inputs, output);

            Assert.Equal(100, Finish(stitcher));
            Assert.InRange(Duration(output), 4.8, 5.3);
        }

        [Fact]
        public void TransportStreamsFromConvertMp4ToTsStitchIntoOneMp4()
        {
            var stitcher = new Stitcher();
            var parts = new List<string>();
            foreach (var name in new[] { "a", "b" })
            {
                string ts = Path.Combine(dir, name + ".ts");
                stitcher.ConvertMp4ToTs(Clip(name + ".mp4"), ts);
                Assert.Equal(100, Finish(stitcher));
                parts.Add(ts);
            }
            string output = Path.Combine(dir, "out.mp4");

            stitcher.Stitch(parts, output, true);

            Assert.Equal(100, Finish(stitcher));
            Assert.InRange(Duration(output), 3.8, 4.4);
        }

        [Fact]
        public void StitchProbesAClipWhoseStreamListIsLargerThanThePipe()
        {
            // 80 audio streams: ffprobe's XML (about 75 KB) does not fit the 64 KB pipe buffer.
            string path = Path.Combine(dir, "many.mp4");
            string maps = string.Concat(Enumerable.Repeat(" -map 1:a", 80));
            Run("ffmpeg.exe", $"-y -v error -f lavfi -i testsrc=size=160x120:rate=25 -f lavfi -i sine -t 2 -map 0:v{maps} -c:v libx264 -pix_fmt yuv420p -c:a aac \"{path}\"");

            var stitcher = new Stitcher();
            Assert.True(Task.Run(() => stitcher.Stitch(new List<string> { path }, Path.Combine(dir, "out.mp4"))).Wait(60000), "the probe did not end");
            Assert.Equal(100, Finish(stitcher));
        }

        [Theory]
        [InlineData("320x240", 44100, "libx264", typeof(DifferentFrameSizesException))]
        [InlineData("160x120", 22050, "libx264", typeof(DifferentAudioFormatException))]
        [InlineData("160x120", 44100, "mpeg4", typeof(DifferentCodecsException))]
        public void StitchRefusesClipsThatDifferFromTheFirst(string size, int rate, string vcodec, Type expected)
        {
            var inputs = new List<string> { Clip("a.mp4", 1), Clip("b.mp4", 1, size, rate, vcodec) };

            Assert.Throws(expected, () => new Stitcher().Stitch(inputs, Path.Combine(dir, "out.mp4")));
        }

        [Fact]
        public void StitchRefusesAClipWithoutAudio()
        {
            var inputs = new List<string> { Clip("a.mp4", 1, audio: false) };

            var ex = Assert.Throws<FileFormatException>(() => new Stitcher().Stitch(inputs, Path.Combine(dir, "out.mp4")));
            Assert.Contains("audio codec", ex.Message);
        }

        [Fact]
        public void FailingFfmpegIsReportedByGetProgress()
        {
            var stitcher = new Stitcher();
            stitcher.Stitch(new List<string> { Clip("a.mp4", 1) }, Path.Combine(dir, "missing", "out.mp4"));

            Assert.Throws<OperationFailedException>(() => Finish(stitcher));
        }
    }
}
