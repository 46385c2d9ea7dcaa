using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.Threading;
using ElvaRia.Tests.UploadAccelerate;
using ElvaRia.Tests.UploadAccelerateServices;
using ElvaRia.Tests.UploadAccelerateUiLogic;
using ElvaRia.Upload.Accelerate;
using ElvaRia.Upload.Accelerate.Clients.Controllers;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Accelerate.HostLogic.Controllers;
using ElvaRia.Upload.Accelerate.Services;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRiaPackageUtil;
using Xunit;
using Host = ElvaRia.Upload.Accelerate.Services.Controllers;

namespace ElvaRia.Tests.UploadAccelerateClients
{
    /// <summary>
    /// 026's six hosts on 027's services, as HostServiceInitializer sets them up past 027's activation
    /// check: the check refuses this unactivated server, and the managers its setup registers go into
    /// the container it leaves. The library database is Jet: the catalogue, its files and its change
    /// monitor are kept in memory; the disk space check is a Windows call, so there is always room.
    /// </summary>
    public class CosaHosts : IDisposable
    {
        private readonly UnactivatedServer server = new UnactivatedServer();
        public Uri HostUri { get; } = new Uri("net.tcp://127.0.0.1:28059/");   // the hosts on 28059 down to 28054
        public Catalogue Catalogue { get; } = new Catalogue();
        public HostFiles Files { get; } = new HostFiles();
        public ChangeMonitor Monitor { get; } = new ChangeMonitor();
        public ServiceContainer Services { get; }
        internal List<SingletonLocalHost> Hosts { get; }

        public CosaHosts()
        {
            Assert.ThrowsAny<Exception>(() => ServerServiceProvider.IntializeServices(null));
            Services = ServerServiceProvider.Services;
            Services.AddService(typeof(ILogWriter), new Log());
            Services.AddService(typeof(CvCrypto), new CvCrypto());
            Services.AddService(typeof(ElvaRia.Data.Local.IDataChangeMonitor), Monitor);
            Services.AddService(typeof(ILibraryInfoManager), Catalogue);
            Services.AddService(typeof(FileSearchProgress), new FileSearchProgress());
            Services.AddService(typeof(IFileSearcher), Files);
            Services.AddService(typeof(ISpaceManager), new Room());
            Services.AddService(typeof(ICacheDataManager), Host.CacheDataManagerFactory.CreateLocalCacheDataManager(Services, server.Dir.File("cache")));
            Services.AddService(typeof(ISyncReportManager), Host.SyncReportManagerFactory.CreateLocalSyncReportManager(Services));
            Services.AddService(typeof(INotificationManager), new Host.LibraryDataNotificationManager(Services));
            Hosts = new List<SingletonLocalHost> { new FileSearcherLocalHost(Services), new SimpleSettingLocalHost(Services), new SyncReportLocalHost(Services),
                new SyncDataNotificationLocalHost(Services), new SyncFileDistributionHost(Services), new FileDataLocalHost(Services) };
            foreach (var host in Hosts)
            {
                host.ServerUri = HostUri;
                host.HostId = "Global\\{" + Guid.NewGuid() + "}";
                Assert.True(host.StartHosting(), host.HostName);
            }
        }

        public void Dispose()
        {
            Hosts.ForEach(host => host.Dispose());
            Services.Dispose();     // the static container is left empty, as for an unactivated server
            server.Dispose();
        }
    }

    /// <summary>A space manager that always has room.</summary>
    public class Room : ISpaceManager
    {
        public bool IsEnoughSpace() { return true; }
        public void FreeUpSpace() { }
    }

    /// <summary>The library's change monitor: raises what the test tells it.</summary>
    public class ChangeMonitor : ElvaRia.Data.Local.IDataChangeMonitor
    {
        public event EventHandler<ElvaRia.Data.Local.DataChangedEventArgs> DataChanged;
        public void StartMonitoring() { }
        public void StopMonitoring() { }
        public void Raise(Guid stamp, DateTime time) { DataChanged?.Invoke(this, new ElvaRia.Data.Local.DataChangedEventArgs { DataStamp = stamp, StampTime = time }); }
    }

    /// <summary>026's hosts read their bindings from App.config, so these run in a collection of their own, ahead of System.Web.</summary>
    public class RemoteManagerTests : IClassFixture<CosaHosts>, IDisposable
    {
        private readonly CosaHosts hosts;
        private readonly ServiceContainer services = new ServiceContainer();

        public RemoteManagerTests(CosaHosts hosts)
        {
            this.hosts = hosts;
            hosts.Catalogue.Chapters.Clear();
            hosts.Files.Files.Clear();
        }

        public void Dispose() { services.Dispose(); }

        private static byte[] Read(Stream stream)
        {
            using (stream)
            using (var copy = new MemoryStream())
            {
                stream.CopyTo(copy);
                return copy.ToArray();
            }
        }

        /// <summary>
        /// Up to 90 s: a connection that Mono's net.tcp listener misses while a host opens holds a call up to
        /// WCF's one-minute timeout before the client tries again (seen on a loaded two-core machine).
        /// </summary>
        private static void WaitFor(Func<bool> condition)
        {
            for (int i = 0; i < 1800 && !condition(); i++) Thread.Sleep(50);
            Assert.True(condition());
        }

        [Fact]
        public void The_library_info_comes_from_the_host_by_chapter_and_reloads()
        {
            Guid checksum = Guid.NewGuid();
            hosts.Catalogue.Add(5, 51, 52).Add(7, 71).Chapters[51].Checksum = checksum;
            var manager = LibraryInfoMangerFactory.CreateRemoteLibraryInfoManager(services, hosts.HostUri);

            manager.InitializeData();

            Assert.Equal(new[] { 5, 7 }, manager.GetRecordIds());
            Assert.Equal(3, manager.GetChapters().Count);
            Assert.Equal(new[] { 5, -1 }, new[] { manager.GetRecordId(52), manager.GetRecordId(99) });
            Assert.Equal(new[] { checksum, Guid.Empty }, new[] { manager.GetChapterChecksum(51), manager.GetChapterChecksum(52) });

            hosts.Catalogue.Chapters.Remove(71);
            manager.InitializeData();
            Assert.Equal(new[] { 5 }, manager.GetRecordIds());
        }

        [Fact]
        public void The_remote_searcher_hands_out_the_hosts_files_with_their_data()
        {
            Guid checksum = Guid.NewGuid();
            hosts.Files.Files.Add(new RepositoryFileInfo
            {
                Id = 42, Checksum = checksum, Size = 3, Duration = 9, FilePath = "/library/Files/42.wmv",
                Location = DataLocations.MP4_720, LocalCacheLocation = DataLocations.MP4_1080,
            });
            hosts.Files.Data[checksum] = new byte[] { 1, 2, 3 };
            hosts.Services.AddService(typeof(IOnlineFileSearcher), new Host.LibraryFileSearchManager(hosts.Services));
            var progress = new FileSearchProgress();

            var files = FileSearcherFactory.CreateRemoteFileSearcher(services, hosts.HostUri).GetFiles(new FileSearchPara { ProgressInfo = progress }).ToList();

            var file = Assert.Single(files);
            Assert.Equal(new object[] { 42, checksum, "/library/Files/42.wmv", DataLocations.MP4_720, DataLocations.MP4_1080, 9, RepositoryTypes.Library },
                new object[] { file.Id, file.Checksum, file.FilePath, file.Location, file.LocalCacheLocation, file.Duration, file.RepositoryType });
            Assert.Equal(new byte[] { 1, 2, 3 }, Read(file.StreamCreator()));
            Assert.Same(file, progress.LastResult);
            Assert.Equal(FileSearchStates.Completed, progress.SearchState);
        }

        [Fact]
        public void The_sync_searcher_takes_files_as_a_registered_client_and_streams_their_data()
        {
            Guid checksum = Guid.NewGuid();
            hosts.Files.Data[checksum] = Enumerable.Range(0, 100000).Select(i => (byte)i).ToArray();
            var searcher = FileSearcherFactory.CreateRemoteSyncFileSearcher(services, hosts.HostUri);
            var progress = new FileSearchProgress();

            // The host finds its sync files in the library database (Jet): none here.
            Assert.Empty(searcher.GetFiles(new FileSearchPara { ProgressInfo = progress }));
            Assert.Equal(FileSearchStates.Completed, progress.SearchState);

            Assert.Equal(hosts.Files.Data[checksum], Read(searcher.GetDataStream(checksum)));
            Assert.Throws<FaultException<string>>(() => searcher.GetDataStream(Guid.NewGuid()));
        }

        [Fact]
        public void Converted_files_are_cached_on_the_host_by_checksum_and_location()
        {
            Guid checksum = Guid.NewGuid();
            var cache = CacheDataManagerFactory.CreateRemoteCacheDataManager(services, hosts.HostUri);
            Assert.False(cache.IsCacheExisted(checksum, DataLocations.MP4_480));
            Assert.Null(cache.GetCacheData(checksum, DataLocations.MP4_480));

            cache.SaveCacheData(new MemoryStream(new byte[] { 9, 8, 7, 6, 5 }), 5, checksum, DataLocations.MP4_480);

            Assert.True(cache.IsCacheExisted(checksum, DataLocations.MP4_480));
            Assert.False(cache.IsCacheExisted(checksum, DataLocations.MP4_720));
            Assert.Equal(new byte[] { 9, 8, 7, 6, 5 }, Read(cache.GetCacheData(checksum, DataLocations.MP4_480)));
        }

        [Fact]
        public void Sync_reports_are_kept_and_counted_by_the_host()
        {
            hosts.Catalogue.Add(1, 11, 12).Add(2, 21);
            var reports = SyncReportManagerFactory.CreateRemoteSyncReportManager(services, hosts.HostUri);

            reports.SaveReport(new SyncReport { ChapterId = 11, ReportType = SyncReportTypes.VsmUploadSuccess, Resolution = FileResolutions.MP4_720 });
            reports.SaveReport(new SyncReport { ChapterId = 21, ReportType = SyncReportTypes.VsmUploadSuccess, Resolution = FileResolutions.MP4_480 });
            reports.SaveReport(new SyncReport { ChapterId = 21, ReportType = SyncReportTypes.Archived, Resolution = FileResolutions.MP4_480 });

            Assert.Equal(new[] { 11 }, reports.GetReports(1).Select(r => r.ChapterId));
            Assert.Equal(new[] { 2 }, reports.GetCompletedRecords());
            Assert.Equal(1, reports.GetNumberOfCompletedRecords());
        }

        /// <summary>The notification host goes down first: the monitor registers once it comes up.</summary>
        [Fact]
        public void The_monitor_raises_the_hosts_change_notices_once_registered()
        {
            var notificationHost = hosts.Hosts.OfType<SyncDataNotificationLocalHost>().Single();
            notificationHost.StopHosting();
            var monitor = DataChangeMonitorFactory.CreateRemoteSyncLibraryDataChangeMonitor(services, hosts.HostUri, 200);
            var seen = new List<Guid>();
            monitor.DataChanged += (s, e) => { lock (seen) seen.Add(e.DataStamp); };
            Guid stamp = Guid.NewGuid();
            var now = DateTime.UtcNow;

            monitor.StartMonitoring();
            Thread.Sleep(500);
            Assert.True(notificationHost.StartHosting());
            WaitFor(() => { hosts.Monitor.Raise(stamp, now); lock (seen) return seen.Count == 1; });
            monitor.StopMonitoring();

            Assert.Equal(stamp, seen[0]);
        }

        [Fact]
        public void Only_newer_notices_with_new_stamps_count_as_changes()
        {
            var monitor = DataChangeMonitorFactory.CreateRemoteSyncLibraryDataChangeMonitor(services, hosts.HostUri, 200);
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

        [Fact]
        public void The_library_info_reloads_for_a_newer_change_notice()
        {
            var monitor = new ChangeMonitor();
            services.AddService(typeof(ElvaRia.Data.Local.IDataChangeMonitor), monitor);
            hosts.Catalogue.Add(3, 31);
            var manager = LibraryInfoMangerFactory.CreateRemoteLibraryInfoManager(services, hosts.HostUri);
            manager.InitializeData();
            var now = DateTime.UtcNow;

            hosts.Catalogue.Add(4, 41);
            monitor.Raise(Guid.NewGuid(), now);
            Assert.Equal(new[] { 3, 4 }, manager.GetRecordIds());

            hosts.Catalogue.Add(5, 51);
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

        [Fact]
        public void The_setting_host_opens_at_the_configured_port_and_answers_while_010s_download_port_is_held()
        {
            var hostUri = new Uri("net.tcp://127.0.0.1:9063/");         // 026's IFileRepositoryServicePort
            var download = new TcpListener(IPAddress.Loopback, 9064);    // 010's DownloadServerPort
            download.Start();
            try
            {
                using (var setting = new SimpleSettingLocalHost(hosts.Services) { ServerUri = hostUri, HostId = "Global\\{" + Guid.NewGuid() + "}" })
                using (var client = new AcceleratorServiceSettingClientProxy(services, hostUri))
                {
                    Assert.True(setting.StartHosting());
                    Assert.False(client.IsSimpleSettingEnabled());   // the service's answer: this server has no simple setting manager
                }
            }
            finally
            {
                download.Stop();
            }
        }
    }
}
