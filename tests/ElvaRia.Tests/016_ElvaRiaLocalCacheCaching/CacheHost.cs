using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.Eventer;
using ElvaRia.LocalCache.Caching;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Common.Events;
using ElvaRia.LocalCache.Common.Http;
using ElvaRia.LocalCache.Common.Initializer;
using ElvaRia.LocalCache.Common.Proxy;
using ElvaRia.LocalCache.Statistics.Implementations.AppMetrics;
using ElvaRia.Tests.LocalCacheCommon;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;

namespace ElvaRia.Tests.LocalCacheCaching
{
    /// <summary>
    /// The file cache as 014's Startup registers it (AddCaching and its initializer), on a data folder.
    /// </summary>
    internal sealed class CacheHost : IDisposable
    {
        public ServiceProvider Services { get; }
        public ICacheService Cache => Services.GetRequiredService<ICacheService>();
        public ConcurrentQueue<Event> Events { get; } = new ConcurrentQueue<Event>();

        private CacheHost(string data)
        {
            var services = new ServiceCollection();
            services.AddSingleton<ILoggerFactory>(NullLoggerFactory.Instance);
            services.AddSingleton(typeof(ILogger<>), typeof(NullLogger<>));
            services.AddSingleton<IApplicationPaths>(new DataPaths(data));
            services.AddSingleton<ILiteDbRepositoryFactory>(p => new LiteDbRepositoryFactory(data, "data.db"));
            services.AddSingleton<IProxyProvider>(p => new ProxyProvider(new LiteDbObjectStore(p.GetRequiredService<ILiteDbRepositoryFactory>())));
            services.AddSingleton<IWebClientFactory>(p => new WebClientFactory(p.GetRequiredService<IProxyProvider>(), new ApplicationInformation("LocalCache", "1.0")));
            services.AddSingleton<IEventService>(new RecordingEvents(Events));
            services.AddAppMetrics();
            var initializer = new Initializer();
            services.AddCaching(initializer, o => o.MinCacheStoreSize = 4096);
            Services = services.BuildServiceProvider();
            initializer.InitializeAllAsync(Services).GetAwaiter().GetResult();
        }

        public static CacheHost Start(string data) => new CacheHost(data);

        /// <summary>Reads the whole file through the cache, as CacheController's File result does.</summary>
        public async Task<byte[]> Get(Uri uri, long offset = 0, long? length = null)
        {
            var result = offset == 0 && length == null
                ? await Cache.RequestFile(uri, CancellationToken.None)
                : await Cache.RequestFile(uri, offset, length, CancellationToken.None);
            using (var stream = result.Stream)
            using (var copy = new MemoryStream())
            {
                await stream.CopyToAsync(copy);
                return copy.ToArray();
            }
        }

        public void Dispose() => Services.Dispose();

        private sealed class RecordingEvents : IEventService
        {
            private readonly ConcurrentQueue<Event> _events;
            public RecordingEvents(ConcurrentQueue<Event> events) { _events = events; }
            public void FireAndForget(Event evt) => _events.Enqueue(evt);
            public Task RaiseEventAsync(Event evt) { _events.Enqueue(evt); return Task.CompletedTask; }
        }
    }

    /// <summary>
    /// A loopback file server: serves the files the test puts in it (with or without Content-Length,
    /// single byte ranges), 404 for the rest, and counts the GETs of each path.
    /// </summary>
    internal sealed class FileServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly ConcurrentDictionary<string, byte[]> _files = new ConcurrentDictionary<string, byte[]>();
        public ConcurrentDictionary<string, int> Gets { get; } = new ConcurrentDictionary<string, int>();
        public bool SendLength { get; set; } = true;
        public string BaseUrl { get; }

        public FileServer()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            BaseUrl = "http://127.0.0.1:" + port;
            _listener.Prefixes.Add(BaseUrl + "/");
            _listener.Start();
            new Thread(Listen) { IsBackground = true }.Start();
        }

        public Uri Add(string path, byte[] content)
        {
            _files[path] = content;
            return new Uri(BaseUrl + path);
        }

        public static byte[] Content(int length, int seed)
        {
            var bytes = new byte[length];
            new Random(seed).NextBytes(bytes);
            return bytes;
        }

        public int GetsOf(string path) => Gets.TryGetValue(path, out var n) ? n : 0;

        private void Listen()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = _listener.GetContext(); }
                catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(_ => Serve(context));
            }
        }

        private void Serve(HttpListenerContext context)
        {
            var path = context.Request.Url.AbsolutePath;
            Gets.AddOrUpdate(path, 1, (_, n) => n + 1);
            using (var response = context.Response)
            {
                if (!_files.TryGetValue(path, out var content))
                {
                    response.StatusCode = 404;
                    return;
                }

                var offset = 0;
                var count = content.Length;
                var range = context.Request.Headers["Range"];
                if (range != null && range.StartsWith("bytes="))
                {
                    var parts = range.Substring(6).Split('-');
                    offset = int.Parse(parts[0]);
                    count = (parts[1].Length > 0 ? int.Parse(parts[1]) + 1 : content.Length) - offset;
                    response.StatusCode = 206;
                }

                response.ContentType = "video/mp4";
                if (SendLength) response.ContentLength64 = count;
                else response.SendChunked = true;
                try { response.OutputStream.Write(content, offset, count); }
                catch (Exception) { }
            }
        }

        public void Dispose()
        {
            try { _listener.Stop(); _listener.Close(); } catch (ObjectDisposedException) { }
        }
    }
}
