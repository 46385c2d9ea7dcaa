using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using CaptureAndConvert.ManagedDirectShowLight;
using CaptureAndConvertUtility.Conversion;
using ElvaRia.Tests.UploadComponents;
using ElvaRiaPackageUtil;
using Xunit;

namespace ElvaRia.Tests.ConversionHelper
{
    /// <summary>
    /// Runs CaptureAndConvertUtility.exe as 029 does (a child process, MONO_IOMAP=all) on media made for the test.
    /// </summary>
    internal static class Helper
    {
        public static string Exe
        {
            get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CaptureAndConvertUtility.exe"); }
        }

        public static int Run(string exe, string arguments)
        {
            var info = new ProcessStartInfo(exe, arguments) { UseShellExecute = false };
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (var p = Process.Start(info))
            {
                Assert.True(p.WaitForExit(120000), exe + " did not end");
                return p.ExitCode;
            }
        }

        public static string Clip(TempDir dir, string name, string size)
        {
            string path = dir.File(name);
            Run("ffmpeg.exe", "-y -v error -f lavfi -i testsrc=duration=2:size=" + size + ":rate=10 -f lavfi -i sine=duration=2 -shortest -c:v ffv1 -c:a pcm_s16le \"" + path + "\"");
            return path;
        }

        public static T Call<T>(object target, string method, params object[] args)
        {
            return (T)target.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).Invoke(target, args);
        }

        public static object Field(object target, string name)
        {
            return target.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(target);
        }
    }

    public class ProgramJobTests : IDisposable
    {
        private readonly TempDir dir = new TempDir();

        public void Dispose() { dir.Dispose(); }

        [Fact]
        public void Video_command_converts_the_source_into_the_destination_and_exits_non_zero_when_it_cannot()
        {
            string src = Helper.Clip(dir, "in.avi", "160x120");
            Assert.Equal(0, Helper.Run(Helper.Exe, "-cmd video -src \"" + src + "\" -des \"" + dir.File("out.wmv") + "\""));

            byte[] head = File.ReadAllBytes(dir.File("out.wmv")).Take(4).ToArray();
            Assert.Equal(new byte[] { 0x30, 0x26, 0xB2, 0x75 }, head); // the ASF header object

            File.WriteAllText(dir.File("text.avi"), "no video");
            Assert.NotEqual(0, Helper.Run(Helper.Exe, "-cmd video -src \"" + dir.File("text.avi") + "\" -des \"" + dir.File("bad.wmv") + "\""));
            Assert.NotEqual(0, Helper.Run(Helper.Exe, "-cmd video -src \"" + dir.File("gone.avi") + "\" -des \"" + dir.File("bad.wmv") + "\""));
        }

        [Fact]
        public void Failed_conversion_of_a_source_whose_path_has_a_brace_is_logged_with_that_path()
        {
            Directory.CreateDirectory(dir.File("a{1}"));
            string src = Path.Combine(dir.File("a{1}"), "text.avi");
            File.WriteAllText(src, "no video");
            Assert.NotEqual(0, Helper.Run(Helper.Exe, "-cmd video -src \"" + src + "\" -des \"" + dir.File("bad.wmv") + "\""));

            string logs = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs", "CaptureAndConvert");
            Assert.Contains(Directory.GetFiles(logs), f => File.ReadAllText(f).Contains("Conversion failed on file: " + src));
        }

        [Fact]
        public void Missing_source_is_reported_as_a_failed_conversion_on_the_pipe()
        {
            string src = dir.File("gone.avi");
            string pipe = Guid.NewGuid().ToString();
            Assert.NotEqual(0, Helper.Run(Helper.Exe, "-cmd video -src \"" + src + "\" -des \"" + dir.File("bad.wmv") + "\" -pipe \"\\\\.\\pipe\\" + pipe + "\""));

            // No server listens here, so the program records the pipe that it wrote the message to.
            string[] logs = Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs", "CaptureAndConvert"));
            Assert.Contains(logs, f => File.ReadAllText(f).Contains("Conversion failed on file: " + src));
            Assert.Contains(logs, f => File.ReadAllText(f).Contains(pipe));
        }

        [Fact]
        public void Image_command_calls_the_named_image_converter_method()
        {
            using (var bmp = new Bitmap(320, 240))
            {
                bmp.Save(dir.File("frame.bmp"), ImageFormat.Bmp);
            }
            Helper.Run(Helper.Exe, "-cmd image -method CreateCoverImage -src \"" + dir.File("frame.bmp") + "\" -des \"" + dir.File("cover.jpg") + "\"");

            using (var img = Image.FromFile(dir.File("cover.jpg")))
            {
                Assert.Equal(ImageFormat.Jpeg.Guid, img.RawFormat.Guid);
                Assert.Equal(320, img.Height);
            }
        }
    }

    [Collection(WsAdminCollection.Name)]
    public class ProgramUploadTests : IDisposable
    {
        private readonly WsAdminFixture fx;
        private readonly TempDir dir = new TempDir();

        public ProgramUploadTests(WsAdminFixture fx) { this.fx = fx; }

        public void Dispose() { dir.Dispose(); }

        [Fact]
        public void Upload_command_puts_the_file_and_records_it_as_synced()
        {
            byte[] content = Enumerable.Range(0, 3000).Select(i => (byte)i).ToArray();
            File.WriteAllBytes(dir.File("clip.mp4"), content);
            using (var values = new RegistryValues(@"SOFTWARE\ElvaRia\ElvaRia Library", "DataPath"))
            {
                values.Set("DataPath", dir.Path);
                Helper.Run(Helper.Exe, string.Format("-cmd upload -src \"{0}\" -checksum C68 -usr {1} -pw {2} -datalocation 4",
                    dir.File("clip.mp4"), WsAdminFixture.User, WsAdminFixture.Password));
            }

            Assert.Equal(content, fx.StandIn.Blobs["720/CV_C68.mp4"]);
            Assert.Single(Directory.GetFiles(Path.Combine(dir.Path, "Cache", "Common", "File Sync"), "SyncFile_*.xml"));
        }
    }

    public class CommandAndConversionRuleTests : IDisposable
    {
        private readonly TempDir dir = new TempDir();

        public void Dispose() { dir.Dispose(); }

        private static object Processor(params string[] args)
        {
            return new global::CaptureAndConvertUtility.CvCommandAnalyzer(args).GetProcessor();
        }

        [Fact]
        public void Arguments_select_the_processor_and_fill_its_options()
        {
            // Option names ignore case, the last repeat wins, an option without a value is ignored.
            var video = (CvConversionProcessor)Processor("-cmd", "none", "-CMD", "video", "-SRC", "a.avi", "-src", "\" b.avi\"", "-des");
            Assert.Equal(Path.GetFullPath("b.avi"), video.SourceFilePath);
            Assert.Equal("", video.DestinationFilePath);
            video.Dispose();

            // The -cmd value is case-sensitive.
            Assert.Null(Processor("-cmd", "Video", "-src", "a.avi"));

            var library = (LibraryVideoProcessor)Processor("-cmd", "libraryconversion", "-videoid", "3,,7,");
            Assert.Equal(new[] { 3, 7 }, library.VideoIds);

            // A bad number in the library options gives no processor.
            Assert.Null(Processor("-cmd", "libraryconversion", "-folderid", "x"));
        }

        [Fact]
        public void Folder_path_lookup_follows_titles_under_their_parents()
        {
            var lib = new ElvaRiaVideo();
            foreach (var c in new[] { Tuple.Create(1, 0, "A"), Tuple.Create(2, 1, "B"), Tuple.Create(3, 0, "B"), Tuple.Create(4, 3, "C") })
            {
                var row = lib.CV_Categories.NewCV_CategoriesRow();
                row.ID = c.Item1; row.ParentID = c.Item2; row.CategoryTitle = c.Item3;
                lib.CV_Categories.AddCV_CategoriesRow(row);
            }
            var processor = new LibraryVideoProcessor();
            Func<string[], int[]> find = path => Helper.Call<List<ElvaRiaVideo.CV_CategoriesRow>>(processor, "GetFolderRowsByPath", lib, path.ToList(), 0, -1)
                .Select(r => r.ID).OrderBy(i => i).ToArray();

            Assert.Equal(new[] { 2 }, find(new[] { "A", "B" }));
            Assert.Equal(new[] { 4 }, find(new[] { "B", "C" }));
            Assert.Empty(find(new[] { "A", "C" }));
            Assert.Equal(new[] { 2, 3 }, find(new[] { "B" })); // several matches: GetFolderByPath refuses them
        }

        [Fact]
        public void Converted_chapter_replaces_the_cached_file_encrypted()
        {
            Directory.CreateDirectory(Path.Combine(dir.Path, "Cache", "Home", "Media"));
            string cache = Path.Combine(dir.Path, "Cache", "Home", "Media", "CV_abc.cache");
            File.WriteAllText(cache, "old");
            byte[] chapter = Enumerable.Range(0, 70000).Select(i => (byte)(i % 251)).ToArray(); // above the 64 KB encrypted head
            File.WriteAllBytes(dir.File("chapter.wmv"), chapter);
            var processor = new LibraryVideoProcessor { BinaryDataPath = dir.Path };

            Helper.Call<object>(processor, "ReplaceCachedVideos", dir.File("chapter.wmv"), "abc");

            Assert.NotEqual(chapter, File.ReadAllBytes(cache));
            using (var crypto = new CvCrypto())
            {
                crypto.DecryptFile(cache);
            }
            Assert.Equal(chapter, File.ReadAllBytes(cache));
        }

        [Fact]
        public void Missing_source_starts_no_converter()
        {
            File.WriteAllText(dir.File("out.wmv"), "kept");
            using (var processor = new CvConversionProcessor { SourceFilePath = dir.File("missing.avi"), DestinationFilePath = dir.File("out.wmv") })
            {
                processor.Start(null);
                Assert.Null(Helper.Field(processor, "hdlConverter"));
            }
            Assert.Equal("kept", File.ReadAllText(dir.File("out.wmv")));
        }

        [Fact]
        public void Failed_conversion_deletes_its_partial_output()
        {
            // wmv2 refuses an odd width: ffmpeg fails after creating its output file.
            string src = Helper.Clip(dir, "odd.avi", "161x120");
            string message = null;
            string[] left = null;
            using (var converter = new CvMediaConverter { SourceFilePath = src, DestinationFilePath = dir.File("odd.wmv") })
            {
                string temp = ((CvTempFileController)Helper.Field(converter, "hdlCtrlTmpFile")).TempPath;
                converter.ProcedureAborted += (s, e) =>
                {
                    message = ((CvEventArgs)e).Exception.Message;
                    left = Directory.GetFiles(temp, "*", SearchOption.AllDirectories);
                };
                converter.Start(null);
                converter.WaitForFinish();
            }
            Assert.Equal("Conversion failed. Please check the log file for more details.", message);
            Assert.Empty(left);
            Assert.False(File.Exists(dir.File("odd.wmv")));
        }

        [Fact]
        public void Conversion_without_progress_is_stopped_at_the_timeout()
        {
            // A FIFO with no writer: the stand-in's probe of the source waits, so no progress comes.
            string src = dir.File("stalled.avi");
            Helper.Run("mkfifo", "\"" + src + "\"");
            var processor = new CvConversionProcessor { SourceFilePath = src, DestinationFilePath = dir.File("stalled.wmv"), ConversionTimeout = 1000 };
            try
            {
                Assert.True(System.Threading.Tasks.Task.Run(() => processor.Start(null)).Wait(60000));
                var converter = (CvMediaConverter)Helper.Field(processor, "hdlConverter");
                // The timeout callback stops the converter (which releases Start) and then closes its wait.
                Assert.True(System.Threading.SpinWait.SpinUntil(() => converter.RegisteredWaitHandle == null, 10000));
                Assert.False(File.Exists(dir.File("stalled.wmv")));
            }
            finally
            {
                // Opening the FIFO for writing and closing it ends the waiting probe.
                System.Threading.Tasks.Task.Run(() => new FileStream(src, FileMode.Open, FileAccess.Write).Dispose()).Wait(5000);
                processor.Dispose();
            }
        }

        [Fact]
        public void Missing_component_is_reported_by_name()
        {
            using (var converter = new CvMediaConverter())
            {
                Exception reported = null;
                converter.ProcedureAborted += (s, e) => reported = ((CvEventArgs)e).Exception;
                Helper.Call<object>(converter, "OnProcedureAborted", new CvEventArgs { Exception = new MissingComponentException("none", "H.264 encoder") });

                Assert.Equal("Missing Component: H.264 encoder. Please install the missing component/codec.", reported.Message);
            }
        }
    }
}
