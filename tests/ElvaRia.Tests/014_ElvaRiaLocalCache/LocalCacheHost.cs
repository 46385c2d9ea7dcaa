using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.Eventer.DependencyInjection;
using ElvaRia.Eventer.Handler;
using ElvaRia.LocalCache;
using ElvaRia.LocalCache.ApiClient;
using ElvaRia.LocalCache.ApiClient.Contracts;
using ElvaRia.LocalCache.Authorization;
using ElvaRia.LocalCache.Caching;
using ElvaRia.LocalCache.Common.Abstractions.Services;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Auth;
using ElvaRia.LocalCache.Common.Auth.AuthProvider;
using ElvaRia.LocalCache.Common.Auth.Local;
using ElvaRia.LocalCache.Common.Caching.File;
using ElvaRia.LocalCache.Common.Caching.Memory;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Config.Internal;
using ElvaRia.LocalCache.Common.Config.User;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Common.Device;
using ElvaRia.LocalCache.Common.Events;
using ElvaRia.LocalCache.Common.Events.Auth;
using ElvaRia.LocalCache.Common.Events.File;
using ElvaRia.LocalCache.Common.HealthCheck;
using ElvaRia.LocalCache.Common.Http;
using ElvaRia.LocalCache.Common.Initializer;
using ElvaRia.LocalCache.Common.Networking;
using ElvaRia.LocalCache.Common.ProcessManager;
using ElvaRia.LocalCache.Common.Proxy;
using ElvaRia.LocalCache.Common.Updater;
using ElvaRia.LocalCache.JobProcessing;
using ElvaRia.LocalCache.RemoteLogging.Alerts;
using ElvaRia.LocalCache.Services;
using ElvaRia.LocalCache.Sockets.Implementations;
using ElvaRia.LocalCache.Sockets.Implementations.Handler;
using ElvaRia.LocalCache.Statistics.Abstractions;
using ElvaRia.LocalCache.Statistics.Implementations.AppMetrics;
using ElvaRia.LocalCache.Web;
using ElvaRia.Stubs.LocalCacheCloud;
using ElvaRia.Tests.LocalCacheCommon;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Builder.Internal;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Hosting.Internal;
using Microsoft.AspNetCore.Hosting.Server.Features;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Http.Features;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.FileProviders;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;
using Microsoft.Extensions.ObjectPool;

namespace ElvaRia.Tests.LocalCacheService
{
    /// <summary>
    /// The LocalCache service as 014's start builds it, without a web server: appsettings.json read into
    /// ApplicationConfiguration/ApplicationPaths, the services of Startup.ConfigureServices (whose
    /// InternalConfiguration, which Config.Get takes from 020's absent hidden resources, points here at the
    /// cloud stand-in), then LocalCacheEngine.Start, which runs the real Startup.Configure; requests go
    /// through the pipeline it builds, in memory, with a browser's cookie.
    /// </summary>
    internal sealed class LocalCacheHost : IDisposable
    {
        public TempFolder Temp { get; } = new TempFolder();
        public LocalCacheCloudServer Cloud { get; }
        public ServiceProvider Services { get; }
        public LocalCacheEngine Engine { get; }
        public string Cookie { get; set; }
        public IApplicationState State => Services.GetRequiredService<IApplicationState>();
        public T Get<T>() => Services.GetRequiredService<T>();

        private readonly WebHost _webHost;

        /// <param name="setUp">Set up before the start (admin user, device known to the cloud, login, setup
        /// complete), so the start enables the service and connects its channel.</param>
        /// <param name="dataPath">The DataPath setting (a temp folder beside the install folder "app" unless given).</param>
        public LocalCacheHost(string connectionMethod = "Auto", string localCacheApi = null, bool setUp = false, string dataPath = null)
        {
            Cloud = HostParts.StartCloud();
            Cloud.Clients["online"] = "secret2";
            Temp.Write("appsettings.json", "{ \"Port\": 5080, \"SecurePort\": 5443, \"BindAddresses\": \"127.0.0.1\", \"BandwidthLimit\": 0, " +
                "\"ConnectionMethod\": \"" + connectionMethod + "\", \"LogDebug\": false, \"MinimumCacheStoreSize\": 65536, \"DataPath\": \"" + (dataPath ?? Temp.Combine("data")) + "\" }");
            var settings = new ConfigurationBuilder().SetBasePath(Temp.Path).AddJsonFile("appsettings.json").Build();
            var configuration = new ApplicationConfiguration(settings);
            // The install folder in the form Program passes it (AppDomain's BaseDirectory, with a trailing separator).
            var paths = new ApplicationPaths(Temp.Combine("app") + Path.DirectorySeparatorChar, dataPath ?? Temp.Combine("data"));
            paths.CreatePaths();
            var initializer = new Initializer();
            var environment = new HostingEnvironment
            {
                EnvironmentName = "Development", ApplicationName = "ElvaRia.LocalCache", ContentRootPath = Temp.Path,
                ContentRootFileProvider = new PhysicalFileProvider(Temp.Path), WebRootFileProvider = new NullFileProvider()
            };
            var internalConfig = new InternalConfiguration
            {
                Urls = { LocalCacheApi = localCacheApi ?? Cloud.BaseUrl, Auth = Cloud.BaseUrl, SignalR = Cloud.BaseUrl + "/CommandHub" },
                OAuth = { ClientId = "localcache", ClientSecret = "secret", RedirectUrl = "http://127.0.0.1:9/connect", ClientIdOnline = "online", ClientSecretOnline = "secret2" },
                Netty = { Host = "127.0.0.1", Port = Cloud.TcpPort }
            };

            // What the web host gives (WebHostBuilder) and Program registers.
            var services = new ServiceCollection();
            services.AddLogging();
            services.AddSingleton<IHostingEnvironment>(environment);
            services.AddSingleton<DiagnosticSource>(new DiagnosticListener("Microsoft.AspNetCore"));
            services.AddSingleton<ObjectPoolProvider, DefaultObjectPoolProvider>();
            services.AddSingleton<IApplicationLifetime>(_lifetime);
            services.AddSingleton(initializer);
            services.AddSingleton<IApplicationConfiguration>(configuration);
            services.AddSingleton<IApplicationPaths>(paths);

            // Startup.ConfigureServices, in its order.
            services.AddMvc(options => options.CacheProfiles.Add("Never", new CacheProfile { NoStore = true, Location = ResponseCacheLocation.None }))
                .SetCompatibilityVersion(CompatibilityVersion.Version_2_1)
                .AddApplicationPart(typeof(Startup).Assembly);
            services.AddSingleton<IApplicationInformation>(ElvaRia.LocalCache.Program.Information);
            services.AddInitializableSingleton<IApplicationState, ApplicationState>(initializer, factory =>
                new ApplicationState(factory.GetService<IObjectStore>(), factory.GetRequiredService<IDeviceStore>(), factory.GetService<ILoggerFactory>().CreateLogger<ApplicationState>()));
            services.AddSingleton<IMemoryCache, MemoryCache>();
            services.AddSingleton<IFileCache>(factory => new FileCache(factory.GetService<IApplicationPaths>().Cache));
            services.AddSingleton<ILiteDbRepositoryFactory>(factory => new LiteDbRepositoryFactory(factory.GetService<IApplicationPaths>().Data, "data.db"));
            services.AddSingleton<IObjectStore, LiteDbObjectStore>();
            services.UseLocalCacheWeb();
            services.AddSingleton(internalConfig);
            services.AddInitializableSingleton<IUserConfiguration, UserConfiguration>(initializer);
            services.AddSingleton<INetworkingService, NetworkingService>();
            services.AddSingleton(factory => new AuthProviderConfig
            {
                AuthUrl = internalConfig.Urls.Auth, ClientId = internalConfig.OAuth.ClientId, ClientSecret = internalConfig.OAuth.ClientSecret,
                RedirectUrl = internalConfig.OAuth.RedirectUrl,
                RefreshAuthClientKeys = new List<AuthClientKey>
                {
                    new AuthClientKey(internalConfig.OAuth.ClientId, internalConfig.OAuth.ClientSecret),
                    new AuthClientKey(internalConfig.OAuth.ClientIdOnline, internalConfig.OAuth.ClientSecretOnline)
                }
            });
            services.AddSingleton<IAuthProvider, AuthProvider>();
            services.AddSingleton<ILocalAuthService, LocalAuthService>();
            services.AddCaching(initializer, o =>
            {
                o.ProviderBandwidthLimit = configuration.BandwidthLimit;
                o.MinCacheStoreSize = configuration.MinimumCacheStoreSize;
            });
            services.AddCors(options =>
            {
                options.AddPolicy("ALL", builder => builder.AllowAnyOrigin().AllowAnyMethod().AllowAnyHeader());
                options.AddPolicy("Auth", builder => builder.WithMethods("POST", "GET").AllowAnyHeader().WithOrigins(Startup.GetWithoutPath(internalConfig.OAuth.RedirectUrl)));
            });
            services.AddSingleton<IWebClientFactory, WebClientFactory>();
            services.AddSingleton<ILocalCacheApiClient>(factory => new LocalCacheApiClient(factory.GetRequiredService<IAuthProvider>(),
                factory.GetRequiredService<IProxyProvider>(), factory.GetRequiredService<ILogger<LocalCacheApiClient>>(), internalConfig.Urls.LocalCacheApi));
            services.AddInitializableSingleton<IDeviceStore, DeviceStore>(initializer);
            services.AddInitializableSingleton<IProxyProvider, ProxyProvider>(initializer);
            services.AddSockets();
            services.AddSingleton<IStatisticsReporter, StatisticsReporter>();
            services.AddAppMetrics();
            services.AddSingleton<IAlertReporter, AlertReporter>();
            services.AddJobProcessing();
            services.AddSingleton<IAuthorizationHandler, RequiresSetupAuthorizationHandler>();
            services.AddAuthorization(options => options.AddPolicy("AllowBeforeSetup", policy => policy.Requirements.Add(new SetupRequirement(true))));
            services.AddAuthorization(options => options.AddPolicy("DisallowBeforeSetup", policy => policy.Requirements.Add(new SetupRequirement(false))));
            services.AddSingleton<IUpdaterTaskFactory, UpdaterTaskFactory>();
            services.AddEventer();
            services.AddSingleton<IEventService, EventService>();
            services.AddSingleton<IEventHandler<AuthenticationSuccessEvent>, AuthSuccessHandler>();
            services.AddSingleton<IHealthCheckService, HealthCheckService>();
            services.AddSingleton<CachePopulatorService>();
            services.AddSingleton<ICachePopulatorService>(p => p.GetRequiredService<CachePopulatorService>());
            services.AddSingleton<IEventHandler<FileDeleteEvent>>(p => p.GetRequiredService<CachePopulatorService>());
            services.AddSingleton<IProcessFactory, ProcessFactory>();
            Services = services.BuildServiceProvider();

            if (setUp)
            {
                // As an earlier run left it: the login is stored without its sign-in event.
                Get<ILocalAuthService>().SetUser("admin", "pw");
                AddDevice(auth: new AuthProvider(Get<AuthProviderConfig>(), Get<IObjectStore>(), Get<IWebClientFactory>(), new NoEvents(), NullLogger<AuthProvider>.Instance));
                Get<IApplicationState>().SetupComplete();
            }

            _webHost = new WebHost(this, new Startup(environment, initializer, configuration));
            Engine = new LocalCacheEngine(_webHost, initializer);
            Engine.Start();
        }

        /// <summary>A cache device registered at the stand-in's API and known to its hub, with a login (through the
        /// service's auth provider unless another is given).</summary>
        public string AddDevice(string name = "cache", IAuthProvider auth = null)
        {
            var device = Cloud.RegisterDevice(name);
            Get<IDeviceStore>().SetDevice(name, device.Token);
            (auth ?? Get<IAuthProvider>()).CompleteAuthorization(Cloud.IssueCode("localcache")).GetAwaiter().GetResult();
            return device.Token;
        }

        /// <summary>Setup as the pages end it (admin user, device, setup complete, enabled), then the admin's login.</summary>
        public async Task CompleteSetupAsync()
        {
            if (State.RequiresSetup)
            {
                Get<ILocalAuthService>().SetUser("admin", "pw");
                AddDevice();
                State.SetupComplete();
                State.TryEnable();
            }

            var login = await SendAsync("POST", "/admin/login", form: "username=admin&password=pw");
            if (login.Location != "/admin") throw new InvalidOperationException("Login failed: " + login.Status);
        }

        public Task<Response> GetAsync(string pathAndQuery, params (string, string)[] headers) => SendAsync("GET", pathAndQuery, headers: headers);

        public Task<Response> PostJsonAsync(string path, string json) => SendAsync("POST", path, json);

        /// <summary>One request through the service's pipeline, as Kestrel hands it over; the cookie is kept.</summary>
        public async Task<Response> SendAsync(string method, string pathAndQuery, string json = null, string form = null, (string, string)[] headers = null)
        {
            var feature = new ResponseFeature();
            var context = new DefaultHttpContext();
            context.Features.Set<IHttpResponseFeature>(feature);
            var request = context.Request;
            request.Method = method;
            request.Scheme = "http";
            request.Host = new HostString("127.0.0.1", 5080);
            var query = pathAndQuery.IndexOf('?');
            request.Path = new PathString(query < 0 ? pathAndQuery : pathAndQuery.Substring(0, query));
            request.QueryString = new QueryString(query < 0 ? "" : pathAndQuery.Substring(query));
            context.Connection.RemoteIpAddress = IPAddress.Loopback;
            var body = json ?? form;
            if (body != null)
            {
                var bytes = Encoding.UTF8.GetBytes(body);
                request.Body = new MemoryStream(bytes);
                request.ContentLength = bytes.Length;
                request.ContentType = json != null ? "application/json" : "application/x-www-form-urlencoded";
            }
            if (Cookie != null) request.Headers["Cookie"] = Cookie;
            foreach (var (name, value) in headers ?? new (string, string)[0]) request.Headers[name] = value;

            using (var scope = Services.CreateScope())
            {
                context.RequestServices = scope.ServiceProvider;
                await _webHost.Pipeline(context);
                await feature.StartAsync();
            }

            foreach (var setCookie in feature.Headers["Set-Cookie"])
            {
                var pair = setCookie.Split(';')[0];
                Cookie = pair.EndsWith("=") ? null : pair;
            }
            return new Response(feature.StatusCode, feature.Headers, ((MemoryStream)feature.Body).ToArray());
        }

        /// <summary>LocalCacheEngine.Stop, as the start does on Ctrl+C.</summary>
        public void Stop()
        {
            if (_stopped) return;
            _stopped = true;
            Engine.Stop();
        }

        private bool _stopped;

        public void Dispose()
        {
            Stop();
            Cloud.Dispose();
            Temp.Dispose();
        }

        public static Task WaitFor(Func<bool> condition, int milliseconds = 20000) => HostParts.WaitFor(condition, milliseconds);

        internal sealed class Response
        {
            public Response(int status, IHeaderDictionary headers, byte[] body)
            {
                Status = status;
                Headers = headers;
                Body = body;
            }

            public int Status { get; }
            public IHeaderDictionary Headers { get; }
            public byte[] Body { get; }
            public string Text => Encoding.UTF8.GetString(Body);
            public string Location => Headers["Location"];
        }

        private readonly TestLifetime _lifetime = new TestLifetime();

        /// <summary>The web host's part: Start runs Startup.Configure and keeps its pipeline; the server listens
        /// (in name) on 127.0.0.1 at 5080 and 5443; Dispose stops the application and its services.</summary>
        private sealed class WebHost : IWebHost
        {
            private readonly LocalCacheHost _host;
            private readonly Startup _startup;

            public WebHost(LocalCacheHost host, Startup startup)
            {
                _host = host;
                _startup = startup;
                ServerFeatures.Set<IServerAddressesFeature>(new ServerAddressesFeature { Addresses = { "http://127.0.0.1:5080", "https://127.0.0.1:5443" } });
            }

            public RequestDelegate Pipeline { get; private set; }
            public IFeatureCollection ServerFeatures { get; } = new FeatureCollection();
            public IServiceProvider Services => _host.Services;

            public void Start()
            {
                var app = new ApplicationBuilder(Services, ServerFeatures);
                _startup.Configure(app, Services.GetRequiredService<ILoggerFactory>(), _host._lifetime);
                Pipeline = app.Build();
            }

            public Task StartAsync(CancellationToken cancellationToken = default) { Start(); return Task.CompletedTask; }
            public Task StopAsync(CancellationToken cancellationToken = default) { _host._lifetime.StopApplication(); return Task.CompletedTask; }

            public void Dispose()
            {
                _host._lifetime.StopApplication();
                _host._lifetime.Stopped.Cancel();
                _host.Services.Dispose();
            }
        }

        private sealed class ResponseFeature : IHttpResponseFeature
        {
            private readonly List<(Func<object, Task> Callback, object State)> _starting = new List<(Func<object, Task>, object)>();
            public int StatusCode { get; set; } = 200;
            public string ReasonPhrase { get; set; }
            public IHeaderDictionary Headers { get; set; } = new HeaderDictionary();
            public Stream Body { get; set; } = new MemoryStream();
            public bool HasStarted { get; private set; }
            public void OnStarting(Func<object, Task> callback, object state) => _starting.Insert(0, (callback, state));
            public void OnCompleted(Func<object, Task> callback, object state) { }

            public async Task StartAsync()
            {
                if (HasStarted) return;
                foreach (var (callback, state) in _starting) await callback(state);
                HasStarted = true;
            }
        }
    }
}
