using System;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using ElvaRia.Tests.UploadComponents;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Data;
using ElvaRia.Upload.Forms;
using ElvaRia.Upload.Forms.Controller;
using ElvaRia.Upload.Forms.Controller.Database;
using ElvaRia.Upload.Forms.Models;
using ElvaRia.Upload.Forms.UI.Option_Panels;
using ElvaRiaPackageUtil;
using Xunit;
using FormsStatus = ElvaRia.Upload.Forms.Models.ProcessStatus;

namespace ElvaRia.Tests.UploadForms
{
    /// <summary>
    /// A library held in memory (CvdbReaderFromDataSet, offered as the ICvdbReader service) in a temporary
    /// data folder that HKLM SOFTWARE\ElvaRia\ElvaRia Library points CvState at. The Jet database is not used.
    /// </summary>
    internal sealed class LinkManagerLibrary : IDisposable
    {
        public readonly TempDir Dir = new TempDir();
        public readonly ElvaRiaVideo Data = new ElvaRiaVideo { EnforceConstraints = false };
        private readonly RegistryValues values = new RegistryValues(@"SOFTWARE\ElvaRia\ElvaRia Library", "DataPath", "DatabasePath", "LocalCachePath");
        public readonly ServiceContainer Services = new ServiceContainer();

        public LinkManagerLibrary()
        {
            values.Set("DataPath", Dir.Path);
            values.Set("DatabasePath", Dir.File("CVDB.mdb"));
            values.Set("LocalCachePath", Dir.Path);
            CvState.ResetState();
            var reader = new CvdbReaderFromDataSet { BinaryDirPath = Dir.Path, LocalCacheDirPath = Dir.Path };
            reader.LoadLibraryContent(Data);
            Services.AddService(typeof(ICvdbReader), reader);
            Directory.CreateDirectory(Dir.File("Files"));
        }

        public void AddRecord(int id, string title, string homeUrl = null, string homeEmbedded = null, int homeStatus = 0, double locationRef = 0)
        {
            var row = Data.CV_Videos.NewCV_VideosRow();
            row.ID = id; row.VideoTitle = title; row.ObjectTypeID = 1; row.CategoryID = 1; row.HomeStatus = homeStatus; row.LocationRef = locationRef;
            if (homeUrl != null) { row.HomeURL = homeUrl; row.HomeEmbeddedLink = homeEmbedded; }
            Data.CV_Videos.AddCV_VideosRow(row);
        }

        /// <summary>
        /// A chapter whose file (Files\ID.ext) is a two-second ffmpeg test clip when clip is set, stored
        /// encrypted as the library stores chapters.
        /// </summary>
        public string AddChapter(int recordId, int id, int number, string checksum, bool clip = false, string extension = ".avi")
        {
            var row = Data.CV_VideoChapters.NewCV_VideoChaptersRow();
            row.ID = id; row.VideoID = recordId; row.ChapterNumber = number; row.ChapterTitle = "Chapter " + number;
            row.FileExtension = extension; row.Checksum = checksum;
            Data.CV_VideoChapters.AddCV_VideoChaptersRow(row);
            string path = Path.Combine(Dir.File("Files"), id + extension);
            if (clip)
            {
                Run("ffmpeg.exe", "-y -v error -f lavfi -i testsrc=duration=2:size=320x240:rate=10 -f lavfi -i sine=duration=2 -shortest -c:v mpeg4 -c:a pcm_s16le \"" + path + "\"");
                using (var crypto = new CvCrypto())
                    crypto.EncryptFile(path);
            }
            return path;
        }

        public static void Run(string exe, string arguments)
        {
            using (var p = Process.Start(new ProcessStartInfo(exe, arguments) { UseShellExecute = false }))
                Assert.True(p.WaitForExit(60000), exe + " did not end");
        }

        /// <summary>
        /// The stream kinds and whole seconds of a media file, by ffprobe (which has no MONO_IOMAP): "video audio 2".
        /// </summary>
        public static string Probe(string file)
        {
            var info = new ProcessStartInfo("ffprobe.exe", "-v error -show_entries stream=codec_type:format=duration -of csv=p=0 \"" + file.Replace('\\', Path.DirectorySeparatorChar) + "\"") { UseShellExecute = false, RedirectStandardOutput = true };
            using (var p = Process.Start(info))
            {
                string[] lines = p.StandardOutput.ReadToEnd().Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
                p.WaitForExit();
                double seconds;
                return string.Join(" ", lines.Select(l => double.TryParse(l, NumberStyles.Float, CultureInfo.InvariantCulture, out seconds) ? Math.Round(seconds).ToString() : l));
            }
        }

        public RecordDetails Load(int id)
        {
            var record = new RecordDetails();
            new ModelInitializer(Services).InitializeRecordInfo(id, record);
            return record;
        }

        public void Dispose()
        {
            values.Dispose();
            CvState.ResetState();
            Dir.Dispose();
        }
    }

    internal static class Wait
    {
        public static void Until(Func<bool> condition, int timeoutMs = 60000)
        {
            var watch = Stopwatch.StartNew();
            while (!condition())
            {
                Assert.True(watch.ElapsedMilliseconds < timeoutMs, "timed out");
                Thread.Sleep(50);
            }
        }

        public static object Call(object target, string method, params object[] args)
        {
            return target.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(target, args);
        }

        public static object Field(object target, string name)
        {
            return target.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(target);
        }
    }

    [Collection("ElvaRiaLibraryRegistry")]
    public class LinkManagerRecordTests : IDisposable
    {
        private readonly LinkManagerLibrary library = new LinkManagerLibrary();

        public void Dispose() { library.Dispose(); }

        [Fact]
        public void Command_line_gives_the_record_id_and_the_panel_of_the_strongest_link_bit()
        {
            var both = new CvCommandAnalyzer(new[] { "ID=42", "link=" + (long)(LinkType.CvLink | LinkType.WebLink) });
            Assert.Equal((42, LinkType.ElvaRiaOnline), (both.RecordId, both.MainLinkType));
            Assert.Equal(LinkType.ElvaRiaWireless, new CvCommandAnalyzer(new[] { "link=" + (long)(LinkType.CvLink | LinkType.FilePath) }).MainLinkType);
            Assert.Equal(LinkType.None, new CvCommandAnalyzer(new[] { "link=" + (long)LinkType.StructSync }).MainLinkType);
            var bad = new CvCommandAnalyzer(new[] { "id=x", "link=x", "stray" });
            Assert.Equal((0, LinkType.None), (bad.RecordId, bad.MainLinkType));
        }

        [Fact]
        public void The_record_is_filled_from_the_library_with_its_links_chapters_and_backups()
        {
            library.AddRecord(7, "Volcanoes", "http://online/v/7", "<iframe src=7>");
            library.AddChapter(7, 71, 2, "CC000000000000000000000000000002");
            library.AddChapter(7, 70, 1, "CC000000000000000000000000000001");
            string backupDir = library.Dir.File(Path.Combine("Backup", "Video Files"));
            Directory.CreateDirectory(backupDir);
            File.WriteAllText(Path.Combine(backupDir, "CC000000000000000000000000000001.avi.bak"), "x");

            RecordDetails record = library.Load(7);

            Assert.Equal((7, "Volcanoes", true, false, false), (record.ID, record.Title, record.EncodedInHome, record.EncodedInWireless, record.EncodedInWmv));
            Assert.Equal(new[] { 1, 2 }, record.Chapters.Values.OrderBy(c => c.ID).Select(c => c.Number));
            Assert.NotNull(record.Chapters[70].BackupFilePath);
            Assert.Null(record.Chapters[71].BackupFilePath);
            Assert.Throws<LibraryRecordException>(() => library.Load(8));
        }

        [Fact]
        public void The_link_manager_reloads_the_record_only_when_its_run_has_completed_and_stopped()
        {
            library.AddRecord(9, "Rivers");
            using (var form = new frmLinkManager(library.Services) { RecordId = 9 })
            {
                var record = (RecordDetails)Wait.Field(form, "recordInfo");
                Wait.Call(form, "RegisterDataModel");
                record.Status = FormsStatus.Completed;
                Thread.Sleep(500);
                Assert.Null(record.Title);

                record.Status = FormsStatus.Completed | FormsStatus.Stopped;
                Wait.Until(() => record.Status == RecordDetails.RecordStatuses.Draft);
                Assert.Equal("Rivers", record.Title);
            }
        }

        [Theory]
        [InlineData(LinkType.ElvaRiaWireless, true, typeof(CtrlLinkDetails), LinkType.ElvaRiaWireless)]
        [InlineData(LinkType.EncodingService, true, typeof(CtrlEncodingDetails), LinkType.EncodingService)]
        [InlineData(LinkType.EncodingService, false, typeof(CtrlGenerateLinks), LinkType.EncodingService)]
        [InlineData(LinkType.ElvaRiaHome | LinkType.ElvaRiaOnline, true, typeof(CtrlGenerateLinks), LinkType.ElvaRiaHome)]
        [InlineData(LinkType.ElvaRiaOnline, true, typeof(CtrlLinkDetails), LinkType.ElvaRiaOnline)]
        public void The_panel_follows_the_link_type_and_what_the_record_has_been_encoded_into(LinkType link, bool encoded, Type panel, LinkType task)
        {
            using (var form = new frmLinkManager(library.Services) { MainLinkType = link })
            {
                var record = (RecordDetails)Wait.Field(form, "recordInfo");
                if (encoded)
                {
                    record.WirelessLink = record.WirelessEmbeddedLink = "http://cache:9053/Player.htm?1";
                    record.HomeLink = record.HomeEmbeddedLink = "http://online/v/1";
                    record.EncodedInWmv = true;
                    record.MobileInfo = new MobileInfo { Encoded = false };
                }
                Wait.Call(form, "ShowLinkStatus");
                Assert.IsType(panel, Wait.Field(form, "currentPanel"));
                Assert.Equal(task, form.MainLinkType == link ? ((ProcessorContext)((IServiceProvider)form).GetService(typeof(ProcessorContext))).Task : LinkType.None);
            }
        }

        [Theory]
        [InlineData(LinkType.ElvaRiaOnline, "ElvaRia Online")]
        [InlineData(LinkType.ElvaRiaWireless, "ElvaRia Wireless")]
        public void Links_are_not_generated_without_a_library_account_or_a_cache_server(LinkType link, string caption)
        {
            using (var home = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home"))
                home.DeleteValue("CacheServerAddress", false);
            CvState.ResetState();
            var services = new ServiceContainer(library.Services);
            services.AddService(typeof(CvHomeUser), new CvHomeUser());
            using (var form = new frmLinkManager(services) { MainLinkType = link })
            {
                // The refusal is a message box on the worker thread; it is closed from here.
                var worker = new Thread(() => Wait.Call(form, "ShowLinkStatus"));
                worker.Start();
                System.Windows.Forms.Form box = null;
                Wait.Until(() => (box = System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>()
                    .FirstOrDefault(f => f.Text == caption && !(f is frmLinkManager))) != null, 30000);
                box.Invoke((Action)box.Close);
                Assert.True(worker.Join(30000));
                Assert.Null(Wait.Field(form, "currentPanel"));
            }
        }

        [Theory]
        [InlineData(LinkType.ElvaRiaHome, DataLocations.MP4_240)]
        [InlineData(LinkType.ElvaRiaTablet, DataLocations.MP4_1080)]
        public void Mobile_and_tablet_versions_default_to_240p_and_1080p_without_saved_info(LinkType task, DataLocations expected)
        {
            var services = new ServiceContainer(library.Services);
            services.AddService(typeof(ProcessorContext), new ProcessorContext { Task = task });
            using (var panel = new CtrlGenerateLinks(services) { RecordInfo = new RecordDetails() })
            {
                Wait.Call(panel, "InitializeConversionController");
                Assert.Equal(expected, ((ProcessController)Wait.Field(panel, "_hdlCtrlProcess")).DataLocation);

                panel.RecordInfo.MobileInfo = new MobileInfo { DataDestination = DataLocations.MP4_480 };
                panel.RecordInfo.TabletInfo = new TabletInfo { DataDestination = DataLocations.MP4_720 };
                Wait.Call(panel, "InitializeConversionController");
                Assert.Equal(task == LinkType.ElvaRiaHome ? DataLocations.MP4_480 : DataLocations.MP4_720,
                    ((ProcessController)Wait.Field(panel, "_hdlCtrlProcess")).DataLocation);
            }
        }

        [Fact]
        public void Link_details_show_the_wireless_link_and_reconverting_deletes_the_converted_files()
        {
            library.AddRecord(6, "Deserts");
            library.AddChapter(6, 60, 1, "EE000000000000000000000000000060");
            string wmv = ModelInitializer.GetWmvFilePath("EE000000000000000000000000000060");
            Directory.CreateDirectory(Path.GetDirectoryName(wmv));
            File.WriteAllText(wmv, "encoded");
            RecordDetails record = library.Load(6);
            record.WirelessLink = "http://127.0.0.1:9053/Player.htm?6";
            var services = new ServiceContainer(ServiceInitializer.GetRootService(library.Services));
            services.AddService(typeof(ProcessorContext), new ProcessorContext { Task = LinkType.ElvaRiaWireless });
            using (var panel = new CtrlLinkDetails(services) { RecordInfo = record })
            {
                Wait.Call(panel, "CtrlLinkDetails_Load", panel, EventArgs.Empty);
                Assert.Equal(record.WirelessLink, ((System.Windows.Forms.TextBox)Wait.Field(panel, "txtNetworkLink")).Text);
                using (var resync = new ResyncManager(panel))
                    resync.ReconvertRecord(record);
            }
            Assert.False(File.Exists(wmv));
            Assert.Equal((null, FormsStatus.Completed | FormsStatus.Stopped), (record.WirelessLink, record.Status));
        }

        [Fact]
        public void Library_lists_come_from_the_record_and_category_tables()
        {
            library.AddRecord(3, "Synced", homeStatus: 1, locationRef: 9138 * 4);
            library.AddRecord(2, "Local", homeStatus: 4);
            library.AddRecord(4, "Other", homeStatus: 5, locationRef: 9139);
            var parent = library.Data.CV_Categories.NewCV_CategoriesRow();
            parent.ID = 1; parent.ParentID = 0; parent.CategoryTitle = "Science";
            library.Data.CV_Categories.AddCV_CategoriesRow(parent);
            var child = library.Data.CV_Categories.NewCV_CategoriesRow();
            child.ID = 2; child.ParentID = 1; child.CategoryTitle = "Physics";
            library.Data.CV_Categories.AddCV_CategoriesRow(child);

            using (var reader = new LibraryCollectionReader(library.Data))
            {
                Assert.Equal(new[] { 3, 4 }, reader.GetSyncVideoList());
                Assert.Equal(1, reader.GetVideoCategoryList()[2]);
                var categories = reader.GetLibraryCategoryList<CvCategory>();
                Assert.Same(categories[1], categories[2].Parent);
                Assert.Equal(new[] { 3 }, reader.GetVideoList(true).Select(v => v.ID));
                Assert.Equal(new[] { 2, 3, 4 }, reader.GetVideoList(false).Select(v => v.ID));
            }
        }

        [Fact]
        public void Online_links_are_refused_without_a_home_account()
        {
            var services = new ServiceContainer();
            var user = new CvHomeUser();
            services.AddService(typeof(CvHomeUser), user);
            services.AddService(typeof(CvHomeCalculator), new CvHomeCalculator(user));
            using (var generator = new HomeLinkGenerator(services))
                Assert.Throws<LibraryRecordException>(() => generator.GenerateLinks(12));
            Assert.NotEqual(AccountType.Library, user.CurrentUserType & AccountType.Library);
        }
    }
}
