using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Threading;
using ElvaRia.Upload.Accelerate;
using ElvaRia.Upload.Accelerate.Clients.Controllers;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Accelerate.Services;
using ElvaRia.Upload.Components.Controller.Database;
using Xunit;

namespace ElvaRia.Tests.UploadAccelerateClients
{
    public class CosaHostFixture : IDisposable
    {
        public CosaHostDouble Host { get; } = new CosaHostDouble(28054);
        public CosaHostDouble FileDataHost { get; } = new CosaHostDouble(28057, CosaHostDouble.Services.FileData);
        public CosaHostDouble NotificationHost { get; } = new CosaHostDouble(28058, CosaHostDouble.Services.Notification);
        public void Dispose() { Host.Dispose(); FileDataHost.Dispose(); NotificationHost.Dispose(); }
    }

    public class RemoteManagerTests : IClassFixture<CosaHostFixture>, IDisposable
    {
        private readonly CosaHostDouble host, fileDataHost, notificationHost;
        private readonly ServiceContainer services = new ServiceContainer();

        public RemoteManagerTests(CosaHostFixture fixture)
        {
            host = fixture.Host;
            fileDataHost = fixture.FileDataHost;
            notificationHost = fixture.NotificationHost;
            host.Chapters.Clear(); host.Files.Clear(); host.FileData.Clear(); host.Reports.Clear();
        }

        public void Dispose() { services.Dispose(); }

        private static LibraryVideoChapterInfo Chapter(int recordId, int chapterId, Guid? checksum = null, long size = 0)
        {
            return new LibraryVideoChapterInfo { Id = chapterId, Checksum = checksum, Size = size, Record = new LibraryVideoInfo { Id = recordId } };
        }

        private static byte[] Read(Stream stream)
        {
            using (stream)
            using (var copy = new MemoryStream())
            {
                stream.CopyTo(copy);
                return copy.ToArray();
            }
        }

        private static void WaitFor(Func<bool> condition)
        {
            for (int i = 0; i < 200 && !condition(); i++) Thread.Sleep(50);
            Assert.True(condition());
        }

        [Fact]
        public void The_library_info_comes_from_the_host_by_chapter_and_reloads()
        {
            Guid checksum = Guid.NewGuid(), stamp = Guid.NewGuid();
            host.Chapters.AddRange(new[] { Chapter(5, 51, checksum), Chapter(5, 52), Chapter(7, 71) });
            host.DataStamp = stamp;
            var manager = LibraryInfoMangerFactory.CreateRemoteLibraryInfoManager(services, host.HostUri);

            manager.InitializeData();

            Assert.Equal(new[] { 5, 7 }, manager.GetRecordIds());
            Assert.Equal(3, manager.GetChapters().Count);
            Assert.Equal(new[] { 5, -1 }, new[] { manager.GetRecordId(52), manager.GetRecordId(99) });
            Assert.Equal(new[] { checksum, Guid.Empty }, new[] { manager.GetChapterChecksum(51), manager.GetChapterChecksum(52) });
            Assert.Equal(stamp, manager.GetDataStamp());

            host.Chapters.RemoveAt(2);
            manager.InitializeData();
            Assert.Equal(new[] { 5 }, manager.GetRecordIds());
        }

        [Fact]
        public void The_remote_searcher_hands_out_the_hosts_files_with_their_data()
        {
            Guid checksum = Guid.NewGuid();
            host.Files.Enqueue(new LibraryOnlineFileInfo
            {
                Id = 42, Checksum = checksum, Size = 3, Duration = 9, Uri = new Uri("file:///library/Files/42.wmv"),
                Resolution = FileResolutions.MP4_720, LocalCacheResolution = FileResolutions.MP4_1080,
            });
            host.FileData[checksum] = new byte[] { 1, 2, 3 };
            host.Analyzed = true;
            var progress = new FileSearchProgress();

            var files = FileSearcherFactory.CreateRemoteFileSearcher(services, host.HostUri).GetFiles(new FileSearchPara { ProgressInfo = progress }).ToList();

            var file = Assert.Single(files);
            Assert.Equal(new object[] { 42, checksum, "/library/Files/42.wmv", DataLocations.MP4_720, DataLocations.MP4_1080, 9, RepositoryTypes.Library },
                new object[] { file.Id, file.Checksum, file.FilePath, file.Location, file.LocalCacheLocation, file.Duration, file.RepositoryType });
            Assert.Equal(new byte[] { 1, 2, 3 }, Read(file.StreamCreator()));
            Assert.Same(file, progress.LastResult);
            Assert.Equal("0 file(s) left", progress.Activity);
            Assert.Equal(FileSearchStates.Completed, progress.SearchState);
        }

        [Fact]
        public void The_sync_searcher_takes_files_as_a_registered_client()
        {
            host.Files.Enqueue(new LibraryOnlineFileInfo { Id = 7, Uri = new Uri("file:///library/Files/7.mp4"), Resolution = FileResolutions.MP4_480, LocalCacheResolution = FileResolutions.None, Encrypted = true });
            host.Files.Enqueue(new LibraryOnlineFileInfo { Id = 8, Uri = new Uri("file:///library/Files/8.mp4"), Resolution = FileResolutions.MP4_240 });

            var files = new List<RepositoryFileInfo>();
            foreach (var file in FileSearcherFactory.CreateRemoteSyncFileSearcher(services, host.HostUri).GetFiles(new FileSearchPara()))
            {
                Assert.Equal(1, host.SyncClientCount);
                files.Add(file);
            }

            Assert.Equal(new[] { 7, 8 }, files.Select(f => f.Id));
            Assert.Equal(new[] { DataLocations.MP4_480, DataLocations.None }, new[] { files[0].Location, files[0].LocalCacheLocation });
            Assert.Equal(RepositoryTypes.EncryptedPackageFileRepository, files[0].RepositoryType);
            Assert.Equal(0, host.SyncClientCount);
        }

        [Fact]
        public void The_sync_searcher_streams_file_data_from_the_library_file_data_service()
        {
            Guid checksum = Guid.NewGuid();
            fileDataHost.FileData[checksum] = Enumerable.Range(0, 100000).Select(i => (byte)i).ToArray();
            var searcher = FileSearcherFactory.CreateRemoteSyncFileSearcher(services, fileDataHost.HostUri);

            Assert.Equal(fileDataHost.FileData[checksum], Read(searcher.GetDataStream(checksum)));
            Assert.Throws<FaultException<string>>(() => searcher.GetDataStream(Guid.NewGuid()));
        }

        [Fact]
        public void Converted_files_are_cached_on_the_host_by_checksum_and_location()
        {
            Guid checksum = Guid.NewGuid();
            var cache = CacheDataManagerFactory.CreateRemoteCacheDataManager(services, fileDataHost.HostUri);
            Assert.False(cache.IsCacheExisted(checksum, DataLocations.MP4_480));
            Assert.Null(cache.GetCacheData(checksum, DataLocations.MP4_480));

            cache.SaveCacheData(new MemoryStream(new byte[] { 9, 8, 7, 6, 5 }), 5, checksum, DataLocations.MP4_480);

            Assert.Equal(".mp4 5", fileDataHost.SavedHeaders);
            Assert.True(cache.IsCacheExisted(checksum, DataLocations.MP4_480));
            Assert.False(cache.IsCacheExisted(checksum, DataLocations.MP4_720));
            Assert.Equal(new byte[] { 9, 8, 7, 6, 5 }, Read(cache.GetCacheData(checksum, DataLocations.MP4_480)));

            cache.CleanCacheData(checksum);
            Assert.False(cache.IsCacheExisted(checksum, DataLocations.MP4_480));
        }

        [Fact]
        public void Sync_reports_are_kept_and_counted_by_the_host()
        {
            host.Chapters.AddRange(new[] { Chapter(1, 11), Chapter(1, 12), Chapter(2, 21) });
            var reports = SyncReportManagerFactory.CreateRemoteSyncReportManager(services, host.HostUri);

            reports.SaveReport(new SyncReport { ChapterId = 11, ReportType = SyncReportTypes.Archived, Resolution = FileResolutions.MP4_720 });
            reports.SaveReport(new SyncReport { ChapterId = 12, ReportType = SyncReportTypes.VsmUploadSuccess, Resolution = FileResolutions.MP4_720 });
            reports.SaveReport(new SyncReport { ChapterId = 21, ReportType = SyncReportTypes.Archived, Resolution = FileResolutions.MP4_480 });

            Assert.Equal(new[] { 11, 12 }, reports.GetReports(1).Select(r => r.ChapterId));
            Assert.Equal(new[] { 2 }, reports.GetCompletedRecords());
            Assert.Equal(1, reports.GetNumberOfCompletedRecords());
        }

        [Fact]
        public void The_monitor_raises_the_hosts_change_notices_while_registered()
        {
            var monitor = DataChangeMonitorFactory.CreateRemoteSyncLibraryDataChangeMonitor(services, notificationHost.HostUri, 200);
            var seen = new List<Guid>();
            monitor.DataChanged += (s, e) => { lock (seen) seen.Add(e.DataStamp); };
            Guid stamp = Guid.NewGuid();

            monitor.StartMonitoring();
            WaitFor(() => notificationHost.ListenerCount == 1);
            notificationHost.Notify(stamp, DateTime.UtcNow);
            WaitFor(() => { lock (seen) return seen.Count == 1; });
            monitor.StopMonitoring();

            Assert.Equal(stamp, seen[0]);
            Assert.Equal(0, notificationHost.ListenerCount);
        }

        [Fact]
        public void Only_newer_notices_with_new_stamps_count_as_changes()
        {
            var monitor = DataChangeMonitorFactory.CreateRemoteSyncLibraryDataChangeMonitor(services, notificationHost.HostUri, 200);
            var seen = new List<Guid>();
            monitor.DataChanged += (s, e) => seen.Add(e.DataStamp);
            var callback = (ElvaRia.Upload.Accelerate.Clients.LibrarySyncDataNotificationService.INotificationServiceCallback)monitor;
            Guid a = Guid.NewGuid(), b = Guid.NewGuid();
            var now = DateTime.UtcNow;

            callback.NotifyClient(new NotificationInfo { DataStamp = a, Time = now });
            callback.NotifyClient(new NotificationInfo { DataStamp = a, Time = now.AddSeconds(1) });  // same stamp
            callback.NotifyClient(new NotificationInfo { DataStamp = b, Time = now.AddSeconds(-1) }); // older
            callback.NotifyClient(new NotificationInfo { DataStamp = b, Time = now });

            Assert.Equal(new[] { a, b }, seen);
        }

        private class ChangeMonitor : ElvaRia.Data.Local.IDataChangeMonitor
        {
            public event EventHandler<ElvaRia.Data.Local.DataChangedEventArgs> DataChanged;
            public void StartMonitoring() { }
            public void StopMonitoring() { }
            public void Raise(Guid stamp, DateTime time) { DataChanged(this, new ElvaRia.Data.Local.DataChangedEventArgs { DataStamp = stamp, StampTime = time }); }
        }

        [Fact]
        public void The_library_info_reloads_for_a_newer_change_notice()
        {
            var monitor = new ChangeMonitor();
            services.AddService(typeof(ElvaRia.Data.Local.IDataChangeMonitor), monitor);
            host.Chapters.Add(Chapter(3, 31));
            var manager = LibraryInfoMangerFactory.CreateRemoteLibraryInfoManager(services, host.HostUri);
            manager.InitializeData();
            var now = DateTime.UtcNow;

            host.Chapters.Add(Chapter(4, 41));
            monitor.Raise(Guid.NewGuid(), now);
            Assert.Equal(new[] { 3, 4 }, manager.GetRecordIds());

            host.Chapters.Add(Chapter(5, 51));
            monitor.Raise(Guid.NewGuid(), now.AddSeconds(-1));
            Assert.Equal(new[] { 3, 4 }, manager.GetRecordIds());
        }

        [Fact]
        public void Simple_settings_are_read_from_the_local_setting_with_their_defaults()
        {
            var setting = new SimpleSetting();
            services.AddService(typeof(SimpleSetting), setting);
            var manager = SimpleSettingManagerFactory.CreateLocalSimpleSettingManager(services);
            setting.IsSimpleSettingsEnabled = null;
            setting.IsVideoUploadEnabled = null;

            Assert.Equal(new[] { false, true }, new[] { manager.IsSimpleSettingEnabled(), manager.IsVideoUploadEnabled() });
            setting.IsSimpleSettingsEnabled = true;
            setting.IsVideoUploadEnabled = false;
            Assert.Equal(new[] { true, false }, new[] { manager.IsSimpleSettingEnabled(), manager.IsVideoUploadEnabled() });
        }
    }

    public class RemoteConnectionTests
    {
        [Fact]
        public void The_monitor_registers_once_the_host_comes_up()
        {
            var hostUri = new Uri("net.tcp://127.0.0.1:28056/");
            var monitor = DataChangeMonitorFactory.CreateRemoteSyncLibraryDataChangeMonitor(new ServiceContainer(), hostUri, 200);
            monitor.StartMonitoring();
            Thread.Sleep(500);
            using (var host = new CosaHostDouble(28056, CosaHostDouble.Services.Notification))
            {
                for (int i = 0; i < 200 && host.ListenerCount == 0; i++) Thread.Sleep(50);
                int listeners = host.ListenerCount;
                monitor.StopMonitoring();
                Assert.Equal(1, listeners);
            }
        }
    }
}
