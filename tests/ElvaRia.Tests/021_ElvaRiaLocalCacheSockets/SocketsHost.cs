using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching;
using ElvaRia.LocalCache.Common.Abstractions.Services;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Auth;
using ElvaRia.LocalCache.Common.Auth.AuthProvider;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Config.User;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Common.Device;
using ElvaRia.LocalCache.Common.Events;
using ElvaRia.LocalCache.Common.Http;
using ElvaRia.LocalCache.Common.Initializer;
using ElvaRia.LocalCache.Common.ProcessManager;
using ElvaRia.LocalCache.Common.Proxy;
using ElvaRia.LocalCache.Common.Updater;
using ElvaRia.LocalCache.JobProcessing;
using ElvaRia.LocalCache.JobProcessing.Processes;
using ElvaRia.LocalCache.Sockets.Abstractions;
using ElvaRia.LocalCache.Sockets.Implementations;
using ElvaRia.LocalCache.Sockets.Models.Enums;
using ElvaRia.LocalCache.Statistics.Implementations.AppMetrics;
using ElvaRia.Stubs.LocalCacheCloud;
using ElvaRia.Tests.LocalCacheCommon;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;

namespace ElvaRia.Tests.LocalCacheSockets
{
    /// <summary>
    /// The LocalCache services the command channel needs, registered as 014's Startup does (AddSockets,
    /// AddCaching, AddJobProcessing and 017's services), with a device and a login issued by the cloud
    /// stand-in; the cache populator (014) is a recording stand-in.
    /// </summary>
    internal sealed class SocketsHost : IDisposable
    {
        public const string Version = "1.0.0";
        public TempFolder Temp { get; } = new TempFolder();
        public LocalCacheCloudServer Cloud { get; }
        public ServiceProvider Services { get; }
        public RecordingPopulator Populator { get; } = new RecordingPopulator();
        public ICommunicationService Channel => Services.GetRequiredService<ICommunicationService>();
        public IServerMessageSender Sender => Services.GetRequiredService<IServerMessageSender>();
        public string DeviceToken { get; }

        public SocketsHost()
        {
            Cloud = HostParts.StartCloud();
            var paths = new Paths(Temp.Path);
            var services = new ServiceCollection();
            services.AddSingleton<ILoggerFactory>(NullLoggerFactory.Instance);
            services.AddSingleton(typeof(ILogger<>), typeof(NullLogger<>));
            services.AddSingleton<IApplicationPaths>(paths);
            services.AddSingleton<IApplicationConfiguration>(new Configuration());
            services.AddSingleton<IApplicationInformation>(new ApplicationInformation("LocalCache", Version));
            services.AddSingleton<ILiteDbRepositoryFactory>(p => new LiteDbRepositoryFactory(paths.Data, "data.db"));
            services.AddSingleton<IObjectStore, LiteDbObjectStore>();
            services.AddSingleton<IProxyProvider, ProxyProvider>();
            services.AddSingleton<IWebClientFactory, WebClientFactory>();
            services.AddSingleton<IEventService>(new NoEvents());
            services.AddSingleton<IDeviceStore, DeviceStore>();
            services.AddSingleton<IApplicationState, ApplicationState>();
            services.AddSingleton<IUserConfiguration, UserConfiguration>();
            services.AddSingleton(new AuthProviderConfig { AuthUrl = Cloud.BaseUrl, ClientId = "localcache", ClientSecret = "secret", RedirectUrl = "http://127.0.0.1/connect" });
            services.AddSingleton<IAuthProvider, AuthProvider>();
            services.AddSingleton<IUpdaterTaskFactory>(p => new UpdaterTaskFactory(p.GetRequiredService<IWebClientFactory>(), paths, p.GetRequiredService<ILoggerFactory>()));
            services.AddSingleton<IProcessFactory, ProcessFactory>();
            services.AddSingleton<ICachePopulatorService>(Populator);
            services.AddSingleton<IApplicationLifetime>(_lifetime);
            services.AddAppMetrics();
            services.AddJobProcessing();
            var initializer = new Initializer();
            services.AddCaching(initializer, o => { });
            services.AddSockets();
            Services = services.BuildServiceProvider();
            initializer.InitializeAllAsync(Services).GetAwaiter().GetResult();

            DeviceToken = Cloud.IssueDeviceToken("cache");
            Services.GetRequiredService<IDeviceStore>().SetDevice("cache", DeviceToken);
            Services.GetRequiredService<IAuthProvider>().CompleteAuthorization(Cloud.IssueCode("localcache")).GetAwaiter().GetResult();
            ((SocketCommunicationService)Channel).ReconnectDelay = TimeSpan.FromMilliseconds(300);
        }

        /// <summary>Connects as 014's ApplicationLifetime.OnEnable does and waits for Ready.</summary>
        public async Task ConnectAsync(SocketConnectionMethod method)
        {
            Channel.Connect(method == SocketConnectionMethod.TcpSocket
                ? new Uri("net.tcp://127.0.0.1:" + Cloud.TcpPort)
                : new Uri(Cloud.BaseUrl + "/CommandHub"), method);
            await WaitFor(() => Channel.GetCurrentStatus() == SocketConnectionStatus.Ready);
        }

        public static Task WaitFor(Func<bool> condition, int milliseconds = 45000) => HostParts.WaitFor(condition, milliseconds);

        public bool HubReceived(string message) => Cloud.HubMessages.Contains(message);

        /// <summary>Starts 018's job workers as 014's Startup does (UseJobProcessing).</summary>
        public void StartJobs() => new TestApp { ApplicationServices = Services }.UseJobProcessing(new JobProcessorOptions());

        public void Dispose()
        {
            _lifetime.StopApplication();
            _lifetime.Stopped.Cancel();
            Services.Dispose();
            Cloud.Dispose();
            Temp.Dispose();
        }

        private readonly TestLifetime _lifetime = new TestLifetime();

        public sealed class RecordingPopulator : ICachePopulatorService
        {
            public ConcurrentQueue<(IList<Uri> Uris, ulong DownloadId)> Added { get; } = new ConcurrentQueue<(IList<Uri>, ulong)>();
            public ConcurrentQueue<Uri> Cancelled { get; } = new ConcurrentQueue<Uri>();
            public void AddToCache(IList<Uri> uris, DateTimeOffset expireTime, ulong downloadId) => Added.Enqueue((uris, downloadId));
            public Task<bool> CancelDownloadAsync(Uri uri) { Cancelled.Enqueue(uri); return Task.FromResult(false); }
        }

        private sealed class Paths : IApplicationPaths
        {
            private readonly string _root;
            public Paths(string root)
            {
                _root = root;
                Logs = Path.Combine(root, "Logs");
                foreach (var path in GetAllPaths()) Directory.CreateDirectory(path);
            }
            public string Logs { get; set; }
            public string Cache => Path.Combine(_root, "Cache");
            public string Data => Path.Combine(_root, "Data");
            public string Base => Path.Combine(_root, "App");
            public string Temp => Path.Combine(_root, "Temp");
            public string Backup => Path.Combine(_root, "Backup");
            public string NewUpdate => Path.Combine(_root, "NewUpdate");
            public void CreatePaths() { }
            public IEnumerable<string> GetAllPaths() => new[] { Logs, Cache, Data, Base, Temp, Backup, NewUpdate };
        }

        private sealed class Configuration : IApplicationConfiguration
        {
            public ushort Port => 5080;
            public ushort SecurePort => 5443;
            public List<IPAddress> BindAddresses { get; } = new List<IPAddress>();
            public long BandwidthLimit => 0;
            public SocketConnectionMethod ConnectionMethod => SocketConnectionMethod.Auto;
            public bool LogDebug => false;
            public long MinimumCacheStoreSize => 0;
        }
    }
}
