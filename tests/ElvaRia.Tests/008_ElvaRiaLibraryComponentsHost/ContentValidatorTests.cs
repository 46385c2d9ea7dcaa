using System;
using System.Diagnostics;
using System.IO;
using ElvaRia.Library.Components.Host.Controllers.LibraryContentValidator;
using ElvaRia.Upload.Components.Controller.FFProbe;
using Xunit;

namespace ElvaRia.Tests.LibraryHost
{
    /// <summary>
    /// The validators' media comparisons: ffprobe (029's reader) reading binaries through the host's HTTP route. The clips are
    /// .mov: for .mp4 addresses 029 rebuilds the file in a temporary path with backslashes, which ffprobe gets unmapped here.
    /// </summary>
    [Collection(HostCollection.Name)]
    public class ContentValidatorTests
    {
        private readonly HostFixture host;

        public ContentValidatorTests(HostFixture host)
        {
            this.host = host;
        }

        private void Clip(int chapterId, int seconds)
        {
            var info = new ProcessStartInfo("ffmpeg", "-v error -y -f lavfi -i testsrc=size=320x240:rate=25 -t " + seconds + " -c:v libx264 -pix_fmt yuv420p \"" + Path.Combine(host.FilesDir, chapterId + ".mov") + "\"")
            {
                UseShellExecute = false,
                CreateNoWindow = true
            };
            using (var ffmpeg = Process.Start(info))
                Assert.True(ffmpeg.WaitForExit(60000) && ffmpeg.ExitCode == 0, "ffmpeg could not make the clip");
        }

        [Fact]
        public void Binaries_probed_through_the_server_compare_by_duration_resolution_and_codec()
        {
            Clip(50, 2);
            Clip(51, 3);
            Clip(53, 5);
            using (var reader = new FfProbeMediaReader(null))
            {
                Func<int, FfProbeResult> format = id => LibraryContentValidatorUtil.GetBinaryFfProbeResult(null, reader, host.Address, id, ".mov");
                Func<int, FfProbeResult> streams = id => LibraryContentValidatorUtil.GetBinaryFfProbeResultInStream(null, reader, host.Address, id, ".mov");
                FfProbeResult two = streams(50), five = streams(53);

                Assert.Equal(320, LibraryContentValidatorUtil.GetVideoWidth(two));
                Assert.Equal(240, LibraryContentValidatorUtil.GetVideoHeight(two));
                Assert.True(LibraryContentValidatorUtil.IsSameResolution(two, five));
                Assert.True(LibraryContentValidatorUtil.IsSameCodec(two, five));
                // Durations match within the 2000 ms deviation setting: 2 s and 3 s do, 2 s and 5 s do not.
                Assert.True(LibraryContentValidatorUtil.IsSameDurationByStream(two, streams(51)));
                Assert.False(LibraryContentValidatorUtil.IsSameDurationByStream(two, five));
                Assert.True(LibraryContentValidatorUtil.IsSameDuration(format(50), format(51)));
                Assert.False(LibraryContentValidatorUtil.IsSameDuration(format(50), format(53)));

                Assert.True(LibraryContentValidatorUtil.DoesDataExistInBinary(null, host.Address, 50, ".mov"));
                Assert.False(LibraryContentValidatorUtil.DoesDataExistInBinary(null, host.Address, 52, ".mov"));
                Assert.Null(LibraryContentValidatorUtil.GetBinaryFfProbeResult(null, reader, host.Address, 52, ".mov"));
            }
        }
    }
}
