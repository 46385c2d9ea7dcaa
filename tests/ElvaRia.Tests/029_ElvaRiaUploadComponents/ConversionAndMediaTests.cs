using System;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.CodeDom.Compiler;
using CaptureAndConvert;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Conversion;
using ElvaRiaPackageUtil;
using Microsoft.Win32;
using Xunit;

namespace ElvaRia.Tests.UploadComponents
{
    /// <summary>
    /// A two-second 320x240 H.264 MP4 made with ffmpeg for the media tests.
    /// </summary>
    public class SampleVideo : IDisposable
    {
        public TempDir Dir { get; } = new TempDir();

        public string Path { get; }

        public SampleVideo()
        {
            Path = Dir.File("clip.mp4");
            var info = new ProcessStartInfo("ffmpeg", "-v error -y -f lavfi -i testsrc=size=320x240:rate=25 -t 2 -c:v libx264 -pix_fmt yuv420p \"" + Path + "\"")
            {
                UseShellExecute = false,
                CreateNoWindow = true
            };
            using (var ffmpeg = Process.Start(info))
                Assert.True(ffmpeg.WaitForExit(60000) && ffmpeg.ExitCode == 0, "ffmpeg could not make the sample video");
        }

        public void Dispose() { Dir.Dispose(); }
    }

    /// <summary>
    /// Media probing through ffprobe, images through ffmpeg, the encoder self-test on the
    /// CaptureAndConvert stand-in, the upload tier and the conversion start.
    /// </summary>
    public class ConversionAndMediaTests : IClassFixture<SampleVideo>
    {
        private readonly SampleVideo video;

        public ConversionAndMediaTests(SampleVideo video) { this.video = video; }

        [Fact]
        public void VideoUtility_probes_duration_frame_size_and_codec()
        {
            Assert.InRange(VideoUtility.GetVideoDuration(video.Path), 1.9, 2.1);
            Assert.Equal(new Size(320, 240), VideoUtility.GetVideoFrameSize(video.Path));
            Assert.True(VideoUtility.IsH264MP4Video(video.Path));
        }

        [Fact]
        public void A_quote_in_the_file_name_reaches_ffprobe_escaped()
        {
            string quoted = video.Dir.File("a \"quoted\" clip.mp4");
            File.Copy(video.Path, quoted, true);
            Assert.InRange(VideoUtility.GetVideoDuration(quoted), 1.9, 2.1);
        }

        [Fact]
        public void CvImageConverter_makes_a_thumbnail_from_a_frame()
        {
            // A temp folder without backslashes: ffmpeg gets the frame path as it is.
            using (var services = new ServiceContainer())
            using (var temp = new CvTempFileController(video.Dir.Path, "frames"))
            {
                services.AddService(typeof(CvTempFileController), temp);
                using (var converter = new CvImageConverter(services))
                {
                    string thumbnail = video.Dir.File("thumb.jpg");
                    Assert.True(converter.CreateThumbnailImage(video.Path, thumbnail));
                    using (var image = Image.FromFile(thumbnail))
                        Assert.Equal(new Size(320, 240), image.Size);
                }
            }
        }

        [Fact]
        public void The_H264_encoder_self_test_builds_a_conversion_graph()
        {
            using (var services = new ServiceContainer())
            using (var temp = new CvTempFileController())
            {
                services.AddService(typeof(CvTempFileController), temp);
                using (var validator = new EncoderValidator(services))
                {
                    validator.ValidateH264EncoderComponents(video.Path);
                    Assert.ThrowsAny<Exception>(() => validator.ValidateH264EncoderComponents(video.Dir.File("missing.mp4")));
                }
            }
        }

        [Fact]
        public void The_upload_tier_follows_the_video_height()
        {
            using (var resolver = new RecordResolutionResolver(null))
            {
                Assert.Equal(DataLocations.MP4_480, resolver.GetHighestQualityLocation(500, ".wmv"));
                Assert.Equal(DataLocations.MP4_720, resolver.GetHighestQualityLocation(576, ".mp4"));
                Assert.Equal(DataLocations.MP4_1080, resolver.GetHighestQualityLocation(1080, ".mp4"));
                Assert.Equal(720, resolver.GetResolutionByDataLocation(DataLocations.MP4_720));
            }
        }

        [Fact]
        public void A_missing_conversion_program_aborts_the_conversion()
        {
            Exception failure = null;
            using (var converter = new CvMediaConvertAlternative { ExecutableDirPath = video.Dir.Path })
            {
                converter.SourceFilePath = video.Path;
                converter.DestinationFilePath = video.Dir.File("out.mp4");
                converter.ProcedureAborted += (s, e) => failure = ((CvEventArgs)e).Exception;
                converter.Start(null);
            }
            var missing = Assert.IsType<FileNotFoundException>(failure);
            Assert.EndsWith("CaptureAndConvertUtility.exe", missing.FileName);
        }
    }

    public class ConversionProgramExitTests
    {
        /// <summary>
        /// Compiles, in place of the conversion program, a small program that writes an empty file where
        /// -des points and exits with 0.
        /// </summary>
        private static void WriteEmptyOutputProgram(string dir)
        {
            const string source = @"
class Program {
    static int Main(string[] args) {
        for (int i = 0; i + 1 < args.Length; i++)
            if (args[i] == ""-des"") System.IO.File.WriteAllBytes(args[i + 1], new byte[0]);
        return 0;
    }
}";
            using (var compiler = CodeDomProvider.CreateProvider("CSharp"))
            {
                var options = new CompilerParameters { GenerateExecutable = true, OutputAssembly = System.IO.Path.Combine(dir, "CaptureAndConvertUtility.exe") };
                var result = compiler.CompileAssemblyFromSource(options, source);
                Assert.False(result.Errors.HasErrors);
            }
        }

        [Fact]
        public void An_empty_converted_file_aborts_the_conversion()
        {
            using (var dir = new TempDir())
            {
                WriteEmptyOutputProgram(dir.Path);
                File.WriteAllText(dir.File("in.avi"), "source");
                Exception failure = null;
                bool finished = false;
                using (var converter = new CvMediaConvertAlternative { ExecutableDirPath = dir.Path })
                {
                    converter.SourceFilePath = dir.File("in.avi");
                    converter.DestinationFilePath = dir.File("out.mp4");
                    converter.ProcedureAborted += (s, e) => failure = (e as CvEventArgs)?.Exception;
                    converter.ProcedureFinished += (s, e) => finished = true;
                    converter.Start(null);
                    converter.WaitForFinish();
                }
                Assert.False(finished);
                Assert.IsType<CvDvrError>(failure);
                Assert.StartsWith("Destination file size is 0.", failure.Message);
            }
        }
    }

    [Collection("ElvaRiaLibraryRegistry")]
    public class ConversionProfileTests
    {
        [Fact]
        public void Graph_settings_round_trip_through_the_registry()
        {
            using (var values = new RegistryValues(@"SOFTWARE\ElvaRia\ElvaRia Home", "EnableCustomizedProfile", "KeepAR"))
            {
                // The customised-profile flag is only changed, never created (the installer creates it).
                values.Set("EnableCustomizedProfile", 0);
                CvProfileManager.SaveGraphSettings(new ConversionGraphSettings { EnableCustomizedProfile = true, KeepAspectRatio = false });
                var read = CvProfileManager.GetGraphSettings();
                Assert.True(read.EnableCustomizedProfile);
                Assert.False(read.KeepAspectRatio);
            }
        }
    }
}
