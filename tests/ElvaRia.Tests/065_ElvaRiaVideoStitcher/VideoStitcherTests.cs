using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Threading;
using ElvaRia.VideoStitcher;
using Xunit;

namespace ElvaRia.Tests.VideoStitcherPart
{
    public class VideoStitcherTests
    {
        private static string Run(string exe, string args)
        {
            var p = Process.Start(new ProcessStartInfo(exe, args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
            p.ErrorDataReceived += (s, e) => { };
            p.BeginErrorReadLine();
            string output = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            return output;
        }

        private static string MakeClip(string dir, string name, int seconds, string size = "160x120")
        {
            string path = Path.Combine(dir, name);
            Run("ffmpeg.exe", $"-y -v error -f lavfi -i testsrc=size={size}:rate=25 -f lavfi -i sine=sample_rate=44100 -t {seconds} -c:v libx264 -pix_fmt yuv420p -c:a aac \"{path}\"");
            return path;
        }

        private static double Duration(string path)
        {
            string text = Run("ffprobe.exe", $"-v error -show_entries format=duration -of default=nw=1:nk=1 \"{path}\"");
            return double.Parse(text.Trim(), CultureInfo.InvariantCulture);
        }

        private static string TempDir()
        {
            string dir = Path.Combine(Path.GetTempPath(), "stitch" + Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Fact]
        public void StitchJoinsTwoClipsIntoOneVideoOfTheirSummedLength()
        {
            string dir = TempDir();
            var inputs = new List<string> { MakeClip(dir, "a.mp4", 2), MakeClip(dir, "b.mp4", 3) };
            string output = Path.Combine(dir, "out.mp4");

            var stitcher = new ElvaRia.VideoStitcher.VideoStitcher();
            stitcher.Stitch(inputs, output);
            for (int i = 0; i < 600 && stitcher.IsRunning(); i++) Thread.Sleep(100);

            Assert.False(stitcher.IsRunning());
            Assert.Equal(100, stitcher.GetProgress());
            Assert.InRange(Duration(output), 4.8, 5.3);
        }

        [Fact]
        public void StitchRefusesClipsOfDifferentFrameSizes()
        {
            string dir = TempDir();
            var inputs = new List<string> { MakeClip(dir, "a.mp4", 1), MakeClip(dir, "b.mp4", 1, "320x240") };

            Assert.Throws<DifferentFrameSizesException>(() => new ElvaRia.VideoStitcher.VideoStitcher().Stitch(inputs, Path.Combine(dir, "out.mp4")));
        }
    }
}
