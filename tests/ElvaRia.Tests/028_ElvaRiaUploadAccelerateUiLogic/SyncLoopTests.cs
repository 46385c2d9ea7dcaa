using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using ElvaRia.Tests.UploadAccelerate;
using ElvaRia.Tests.UploadComponents;
using ElvaRia.Upload.Accelerate;
using ElvaRia.Upload.Accelerate.Clients.Controllers;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Accelerate.UiLogic;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRiaPackageUtil;
using Xunit;

namespace ElvaRia.Tests.UploadAccelerateUiLogic
{
    public class SyncLoopTests : IClassFixture<SampleVideo>, IDisposable
    {
        private readonly SampleVideo video;
        private readonly TempDir dir = new TempDir();
        private readonly ServiceContainer services = new ServiceContainer();
        private readonly HostFiles host = new HostFiles();
        private readonly HostCache cache = new HostCache();
        private readonly Uploads uploads = new Uploads();
        private readonly Reports reports = new Reports();
        private readonly Log log = new Log();
        private readonly CvTempFileController temp;

        public SyncLoopTests(SampleVideo video)
        {
            this.video = video;
            temp = new CvTempFileController(dir.Path, "tmp");
            services.AddService(typeof(CvTempFileController), temp);
            services.AddService(typeof(ILogWriter), log);
            services.AddService(typeof(FileSearchProgress), new FileSearchProgress());
            services.AddService(typeof(FileConversionProgress), new FileConversionProgress());
            services.AddService(typeof(FileUploadProgress), new FileUploadProgress());
            services.AddService(typeof(CodecInfo), new CodecInfo());
            services.AddService(typeof(SimpleSetting), new SimpleSetting());
            services.AddService(typeof(ISimpleSettingManager), SimpleSettingManagerFactory.CreateLocalSimpleSettingManager(services));
            services.AddService(typeof(ICodecInfoManager), CodecInfoManagerFactory.CreateIntelCodecInfoManager(services));
            services.AddService(typeof(IFileConverter), FileConverterFactory.CreateH264Converter(services, dir.Path));
            services.AddService(typeof(IFileSearcher), host);
            services.AddService(typeof(ICacheDataManager), cache);
            services.AddService(typeof(IFileUploader), uploads);
            services.AddService(typeof(ISyncReportManager), reports);
        }

        public void Dispose()
        {
            services.Dispose();
            dir.Dispose();
        }

        private RepositoryFileInfo Chapter(int id, DataLocations location)
        {
            return new RepositoryFileInfo { Id = id, FilePath = video.Path, Checksum = Guid.NewGuid(), Location = location, LocalCacheLocation = location, StreamCreator = () => File.OpenRead(video.Path) };
        }

        [Fact]
        public void Each_file_is_reused_or_converted_then_uploaded_and_archived_on_the_host()
        {
            var matching = Chapter(1, DataLocations.MP4_240);   // a 240-line H.264 MP4 already
            var converted = Chapter(2, DataLocations.MP4_480);  // must be converted to 480 lines
            var cached = Chapter(3, DataLocations.MP4_720);     // the host holds a converted copy
            cache.Files[HostCache.Key(cached.Checksum, DataLocations.MP4_720)] = new byte[] { 7, 2, 0 };
            host.Files.AddRange(new[] { matching, converted, cached });
            byte[] source = File.ReadAllBytes(video.Path);

            using (var controller = new FileSyncProcessController(services))
            {
                Exception aborted = null;
                controller.ProcessAborted += (s, e) => aborted = e.Exception;
                controller.Start(true);
                Assert.Null(aborted);
            }

            Assert.Equal(source, uploads.Files[1]);
            Assert.NotEqual(source, uploads.Files[2]);
            Assert.Equal(new byte[] { 7, 2, 0 }, uploads.Files[3]);
            Assert.Equal(source, cache.Files[HostCache.Key(matching.Checksum, DataLocations.MP4_240)]);
            Assert.Equal(uploads.Files[2], cache.Files[HostCache.Key(converted.Checksum, DataLocations.MP4_480)]);
            Assert.Equal(new[] { "1 MP4_240", "2 MP4_480" }, reports.Saved.Select(r => r.ChapterId + " " + r.Resolution));
            Assert.All(reports.Saved, r => Assert.Equal(SyncReportTypes.Archived, r.ReportType));
            Assert.Equal("All sync process completed.", services.GetService<FileSearchProgress>().Activity);
            Assert.Empty(Directory.GetFiles(temp.TempPath));
        }

        [Fact]
        public void Stopping_cancels_the_loop_before_the_next_file()
        {
            host.Files.AddRange(new[] { Chapter(1, DataLocations.MP4_240), Chapter(2, DataLocations.MP4_240) });
            ((SimpleSetting)services.GetService(typeof(SimpleSetting))).IsVideoUploadEnabled = false;
            using (var controller = new FileSyncProcessController(services))
            {
                host.BeforeEach = file => { if (file.Id == 2) controller.Stop(); };
                Exception aborted = null;
                controller.ProcessAborted += (s, e) => aborted = e.Exception;
                controller.Start(true);

                Assert.IsType<OperationCanceledException>(aborted);
            }
            Assert.Equal(new[] { 1 }, reports.Saved.Select(r => r.ChapterId));
            Assert.Empty(uploads.Files);
        }
    }
}
