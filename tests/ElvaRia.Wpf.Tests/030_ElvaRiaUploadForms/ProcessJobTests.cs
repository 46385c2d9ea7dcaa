using System;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Threading;
using ElvaRia.Tests.UploadComponents;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Data;
using ElvaRia.Upload.Forms;
using ElvaRia.Upload.Forms.Controller;
using ElvaRia.Upload.Forms.Controller.Database;
using ElvaRia.Upload.Forms.Models;
using Xunit;
using FormsStatus = ElvaRia.Upload.Forms.Models.ProcessStatus;

namespace ElvaRia.Tests.UploadForms
{
    /// <summary>
    /// The link panel's runs (ProcessController) on a record with one two-second chapter, stored encrypted:
    /// conversion by CaptureAndConvertUtility.exe on ffmpeg, the upload to the wsAdmin stand-in.
    /// </summary>
    [Collection(WsAdminCollection.Name)]
    public class ProcessJobTests : IDisposable
    {
        private const string Checksum = "AB00000000000000000000000000C030";
        private readonly WsAdminFixture fx;
        private readonly LinkManagerLibrary library = new LinkManagerLibrary();

        public ProcessJobTests(WsAdminFixture fx) { this.fx = fx; }

        public void Dispose() { library.Dispose(); }

        private ServiceContainer Services(LinkType task, string password = WsAdminFixture.Password)
        {
            var services = new ServiceContainer(ServiceInitializer.GetRootService(library.Services));
            services.AddService(typeof(ProcessorContext), new ProcessorContext { Task = task, MainLinkType = task });
            services.AddService(typeof(CvHomeUser), new CvHomeUser { UserName = WsAdminFixture.User, Password = password });
            return services;
        }

        private static void Run(ProcessController controller, RecordDetails record, int id)
        {
            controller.BeginProcess(id);
            Wait.Until(() => (record.Status & FormsStatus.Stopped) != 0, 180000);
        }

        [Fact]
        public void The_mobile_version_is_converted_uploaded_and_recorded_as_made()
        {
            library.AddRecord(20, "Clip", "http://online/v/20", "<iframe src=20>");
            library.AddChapter(20, 200, 1, Checksum, clip: true);
            var services = Services(LinkType.ElvaRiaHome);
            var record = new RecordDetails();
            new ModelInitializer(services).InitializeRecordInfo(20, record);
            Assert.Equal((240, DataLocations.MP4_240, false), (record.MobileInfo.MaxResolution, record.MobileInfo.DataDestination, record.MobileInfo.Encoded));

            using (var controller = new ProcessController(services) { RecordInfo = record, DataLocation = record.MobileInfo.DataDestination })
                Run(controller, record, 20);

            Assert.Equal(FormsStatus.Completed | FormsStatus.Stopped, record.Status);
            Assert.Equal((ChapterStage.Synchronization, FormsStatus.Completed), (record.Chapters[200].Stage, record.Chapters[200].Status));
            File.WriteAllBytes(library.Dir.File("blob.mp4"), fx.StandIn.Blobs.First(b => b.Key.EndsWith("CV_" + Checksum + ".mp4")).Value);
            Assert.Equal("video audio 2", LinkManagerLibrary.Probe(library.Dir.File("blob.mp4")));
            var reloaded = new RecordDetails();
            new ModelInitializer(services).InitializeRecordInfo(20, reloaded);
            Assert.True(reloaded.MobileInfo.Encoded);
        }

        [Fact]
        public void A_refused_upload_aborts_the_run_and_the_mobile_version_is_not_recorded_as_made()
        {
            library.AddRecord(24, "Clip", "http://online/v/24", "<iframe src=24>");
            library.AddChapter(24, 240, 1, "AB00000000000000000000000000C031", clip: true);
            var services = Services(LinkType.ElvaRiaHome, "wrong");
            var record = new RecordDetails();
            new ModelInitializer(services).InitializeRecordInfo(24, record);

            using (var controller = new ProcessController(services) { RecordInfo = record })
                Run(controller, record, 24);

            Assert.Equal((FormsStatus.Aborted | FormsStatus.Stopped, FormsStatus.Aborted), (record.Status, record.Chapters[240].Status));
            var reloaded = new RecordDetails();
            new ModelInitializer(services).InitializeRecordInfo(24, reloaded);
            Assert.False(reloaded.MobileInfo.Encoded);
        }

        [Fact]
        public void The_wireless_panel_opens_its_run_links_the_record_at_the_cache_server_set_in_hklm_and_reconvert_drops_the_cache()
        {
            library.AddRecord(23, "Clip");
            library.AddChapter(23, 230, 1, Checksum, clip: true);
            using (var home = new RegistryValues(@"SOFTWARE\ElvaRia\ElvaRia Home", "CacheServerAddress"))
            {
                home.Set("CacheServerAddress", "127.0.0.1");
                CvState.ResetState();
                Assert.Equal("127.0.0.1", CvState.HomeUser.CacheServerAddress);
                using (var form = new frmLinkManager(library.Services) { MainLinkType = LinkType.ElvaRiaWireless })
                {
                    Wait.Call(form, "ShowLinkStatus");
                    Assert.IsType<ElvaRia.Upload.Forms.UI.Option_Panels.CtrlGenerateLinks>(Wait.Field(form, "currentPanel"));
                }

                RecordDetails record = library.Load(23);
                using (var controller = new ProcessController(Services(LinkType.ElvaRiaWireless)) { RecordInfo = record })
                    Run(controller, record, 23);

                Assert.Equal(FormsStatus.Completed | FormsStatus.Stopped, record.Status);
                Assert.Equal("http://127.0.0.1:9053/Player.htm?23", record.WirelessLink);

                string cached = FilePathFinder.GetCachedFilePath(CvState.CacheDataDirPath, Checksum, DataLocations.ALL);
                Assert.True(File.Exists(cached));
                using (var resync = new ResyncManager(Services(LinkType.ElvaRiaWireless)))
                    resync.ReconvertRecord(record);
                Assert.False(File.Exists(cached));
                Assert.Null(library.Load(23).WirelessLink);
            }
        }

        [Fact]
        public void The_encoding_service_backs_up_the_chapter_and_encodes_it_into_wmv_and_restore_puts_it_back()
        {
            library.AddRecord(21, "Clip");
            string chapter = library.AddChapter(21, 210, 1, Checksum, clip: true);
            byte[] stored = File.ReadAllBytes(chapter);
            var services = Services(LinkType.EncodingService);
            RecordDetails record = library.Load(21);
            Assert.False(record.EncodedInWmv);

            using (var controller = new ProcessController(services) { RecordInfo = record })
                Run(controller, record, 21);

            Assert.Equal(FormsStatus.Completed | FormsStatus.Stopped, record.Status);
            Assert.Equal(stored, File.ReadAllBytes(record.Chapters[210].BackupFilePath));
            Assert.Equal("video audio 2", LinkManagerLibrary.Probe(ModelInitializer.GetWmvFilePath(Checksum)));
            Assert.True(library.Load(21).EncodedInWmv);

            // The encoding details panel's restore; its CV_VideoChapters update is Jet's and stops there.
            var restore = new RestoreController(services) { RecordInfo = record };
            var ended = new ManualResetEvent(false);
            restore.ProcedureFinished += (s, e) => ended.Set();
            restore.ProcedureAborted += (s, e) => ended.Set();
            restore.Start(null);
            Assert.True(ended.WaitOne(30000));
            Assert.Equal(stored, File.ReadAllBytes(chapter));
            Assert.False(library.Load(21).EncodedInWmv);
        }

        [Fact]
        public void A_chapter_without_its_file_stops_the_run_as_aborted()
        {
            library.AddRecord(22, "Gone");
            library.AddChapter(22, 220, 1, Checksum);
            RecordDetails record = library.Load(22);

            using (var controller = new ProcessController(Services(LinkType.ElvaRiaHome)) { RecordInfo = record })
                Run(controller, record, 22);

            Assert.Equal(FormsStatus.Aborted | FormsStatus.Stopped, record.Status);
            Assert.Equal(FormsStatus.MissingFile, record.Chapters[220].Status);
        }
    }
}
