/*
 * Wires up the local cache host in two phases. ConfigureServices registers MVC, caches, storage,
 * auth, CORS, sockets, statistics, job processing, authorization policies and event handlers.
 * Configure then builds the request pipeline and links service events together. The injected
 * Initializer is passed to every initializable singleton, and the application configuration
 * supplies the caching limits. When the communication service reports ready, the application state
 * is marked ready; state changes are forwarded to ApplicationLifetime; IP changes are pushed to
 * the server; and statistics reporting runs until the host starts stopping.
 */
using ElvaRia.LocalCache.ApiClient;
using ElvaRia.LocalCache.ApiClient.Contracts;
using ElvaRia.LocalCache.Authorization;
using ElvaRia.LocalCache.Caching;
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
using ElvaRia.LocalCache.Common.Proxy;
using ElvaRia.LocalCache.Common.Updater;
using ElvaRia.LocalCache.Common.ProcessManager;
using ElvaRia.LocalCache.Common.Abstractions.Services;
using ElvaRia.LocalCache.JobProcessing;
using ElvaRia.LocalCache.JobProcessing.Processes;
using ElvaRia.LocalCache.JobProcessorFilters;
using ElvaRia.LocalCache.Middleware.DefaultHeaders;
using ElvaRia.LocalCache.RemoteLogging.Alerts;
using ElvaRia.LocalCache.Sockets.Implementations.Handler;
using ElvaRia.LocalCache.Statistics;
using ElvaRia.LocalCache.Statistics.Abstractions;
using ElvaRia.LocalCache.Statistics.Implementations.AppMetrics;
using ElvaRia.LocalCache.Web;
using ElvaRia.Eventer.Handler;
using ElvaRia.Eventer.DependencyInjection;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Sockets.Implementations;
using ElvaRia.LocalCache.Sockets.Abstractions;
using ElvaRia.LocalCache.Services;
using Microsoft.AspNetCore.Cors.Infrastructure;

namespace ElvaRia.LocalCache
{
    public class Startup
    {
        /// <summary>
        /// Shared by every AddInitializableSingleton call and by AddCaching, so all of those
        /// services are handed to this same initializer.
        /// </summary>
        private readonly Initializer _initializer;
        /// <summary>
        /// Supplies the bandwidth limit and minimum cache store size that are copied into the
        /// caching options.
        /// </summary>
        private readonly IApplicationConfiguration _applicationConfiguration;

        /// <summary>
        /// Needed in ConfigureServices to load the internal configuration for this environment.
        /// </summary>
        public IHostingEnvironment HostingEnvironment { get; }

        public Startup(IHostingEnvironment env, Initializer initializer, IApplicationConfiguration applicationConfiguration)
        {
            _initializer = initializer;
            _applicationConfiguration = applicationConfiguration;
            HostingEnvironment = env;
        }

        /// <summary>
        /// internalConfig is loaded partway through and captured directly by the Auth CORS policy.
        /// The factory lambdas, by contrast, resolve their dependencies only when their singleton
        /// is first requested, so their position among the registrations does not limit which
        /// services they can reach.
        /// </summary>
        public void ConfigureServices(IServiceCollection services)
        {
            services.AddMvc(options =>
            {
                // The "Never" profile lets actions opt out of response caching: NoStore with
                // location None produces a no-store Cache-Control header.
                options.CacheProfiles.Add("Never",
                    new CacheProfile()
                    {
                        NoStore = true,
                        Location = ResponseCacheLocation.None
                    });
            }).SetCompatibilityVersion(CompatibilityVersion.Version_2_1);

            services.AddSingleton<IApplicationInformation>(Program.Information);

            // Built by hand so the state receives the object store, the device store and a typed
            // logger, while still being handed to the initializer.
            services.AddInitializableSingleton<IApplicationState, ApplicationState>(_initializer, factory =>
                new ApplicationState(factory.GetService<IObjectStore>(), factory.GetRequiredService<IDeviceStore>(), factory.GetService<ILoggerFactory>().CreateLogger<ApplicationState>()));

            services.AddSingleton<IMemoryCache, MemoryCache>();

            // Files and the database use different application path roots: Cache holds the file
            // cache, and Data holds data.db.
            services.AddSingleton<IFileCache>(factory => new FileCache(factory.GetService<IApplicationPaths>().Cache));

            services.AddSingleton<ILiteDbRepositoryFactory>(factory =>
                new LiteDbRepositoryFactory(factory.GetService<IApplicationPaths>().Data, "data.db"));

            services.AddSingleton<IObjectStore, LiteDbObjectStore>();

            // Paired with app.UseLocalCacheWeb in Configure.
            services.UseLocalCacheWeb();

            // Loaded once and registered as an instance, so the auth provider config, the Auth
            // CORS policy and the API client all read the same InternalConfiguration.
            var internalConfig = Config.Get(HostingEnvironment);

            services.AddSingleton(internalConfig);

            services.AddInitializableSingleton<IUserConfiguration, UserConfiguration>(_initializer);
            services.AddSingleton<INetworkingService, NetworkingService>();

            // Two refresh keys are listed, the regular OAuth client and the online client, each
            // with its own id and secret; the regular pair also fills ClientId and ClientSecret.
            services.AddSingleton(factory =>
            {
                var configuration = factory.GetRequiredService<InternalConfiguration>();

                return new AuthProviderConfig()
                {
                    AuthUrl = configuration.Urls.Auth,
                    ClientId = configuration.OAuth.ClientId,
                    ClientSecret = configuration.OAuth.ClientSecret,
                    RedirectUrl = configuration.OAuth.RedirectUrl,
                    RefreshAuthClientKeys = new List<AuthClientKey>
                    {
                        new AuthClientKey(configuration.OAuth.ClientId, configuration.OAuth.ClientSecret),
                        new AuthClientKey(configuration.OAuth.ClientIdOnline, configuration.OAuth.ClientSecretOnline)
                    }
                };
            });
            services.AddSingleton<IAuthProvider, AuthProvider>();
            services.AddSingleton<ILocalAuthService, LocalAuthService>();

            services.AddCaching(_initializer, o =>
            {
                o.ProviderBandwidthLimit = _applicationConfiguration.BandwidthLimit;
                o.MinCacheStoreSize = _applicationConfiguration.MinimumCacheStoreSize;
            });

            // "ALL" accepts any origin, method and header. "Auth" allows only GET and POST from
            // the origin of the OAuth redirect URL.
            services.AddCors(options =>
            {
                options.AddPolicy("ALL", builder =>
                {
                    builder
                    .AllowAnyOrigin()
                    .AllowAnyMethod()
                    .AllowAnyHeader();
                });

                // The redirect URL is reduced by GetWithoutPath because a CORS origin is compared
                // as scheme, host and port, without any path.
                options.AddPolicy("Auth", builder =>
                {
                    builder
                    .WithMethods("POST", "GET")
                    .AllowAnyHeader()
                    .WithOrigins(GetWithoutPath(internalConfig.OAuth.RedirectUrl));
                });
            });

            services.AddSingleton<IWebClientFactory, WebClientFactory>();

            // Built by hand because the API base URL comes from InternalConfiguration and not from
            // the container.
            services.AddSingleton<ILocalCacheApiClient>(factory =>
                new LocalCacheApiClient(factory.GetRequiredService<IAuthProvider>(),
                    factory.GetRequiredService<IProxyProvider>(),
                    factory.GetRequiredService<ILogger<LocalCacheApiClient>>(),
                    factory.GetRequiredService<InternalConfiguration>().Urls.LocalCacheApi));

            // The API client above depends on the proxy provider, which is registered here through
            // the initializer.
            services.AddInitializableSingleton<IDeviceStore, DeviceStore>(_initializer);
            services.AddInitializableSingleton<IProxyProvider, ProxyProvider>(_initializer);

            services.AddSockets();

            services.AddSingleton<IStatisticsReporter, StatisticsReporter>();
            services.AddAppMetrics();

            services.AddSingleton<IAlertReporter, AlertReporter>();
            services.AddJobProcessing();

            // This handler evaluates SetupRequirement. The flag given to each requirement is what
            // separates AllowBeforeSetup (true) from DisallowBeforeSetup (false).
            services.AddSingleton<IAuthorizationHandler, RequiresSetupAuthorizationHandler>();
            services.AddAuthorization(options =>
            {
                options.AddPolicy("AllowBeforeSetup", policy =>
                    policy.Requirements.Add(new SetupRequirement(true)));
            });
            // A second AddAuthorization call adds to the same options, so both policies end up
            // registered.
            services.AddAuthorization(options =>
            {
                options.AddPolicy("DisallowBeforeSetup", policy =>
                    policy.Requirements.Add(new SetupRequirement(false)));
            });

            services.AddSingleton<IUpdaterTaskFactory, UpdaterTaskFactory>();
            services.AddEventer();
            services.AddSingleton<IEventService, EventService>();
            services.AddSingleton<IEventHandler<AuthenticationSuccessEvent>, AuthSuccessHandler>();
            services.AddSingleton<IHealthCheckService, HealthCheckService>();
            // A single CachePopulatorService is registered under its concrete type and exposed as
            // both ICachePopulatorService and the FileDeleteEvent handler, so both resolve to that
            // one object and share its state.
            services.AddSingleton<CachePopulatorService>();
            services.AddSingleton<ICachePopulatorService>(p => p.GetRequiredService<CachePopulatorService>());
            services.AddSingleton<IEventHandler<FileDeleteEvent>>(p => p.GetRequiredService<CachePopulatorService>());
            services.AddSingleton<IProcessFactory, ProcessFactory>();
        }

        /// <summary>
        /// The event handlers attached here capture app.ApplicationServices, so they resolve
        /// services from the root provider whenever they fire.
        /// </summary>
        public void Configure(IApplicationBuilder app, ILoggerFactory loggerFactory, IApplicationLifetime applicationLifetime)
        {
            var appState = app.ApplicationServices.GetRequiredService<IApplicationState>();
            var communicationService = app.ApplicationServices.GetRequiredService<ICommunicationService>();
            var userConfig = app.ApplicationServices.GetRequiredService<IUserConfiguration>();

            app.UseLocalCacheWeb();
            AddMetrics(app.ApplicationServices.GetService(typeof(IStatisticsLogger)) as IStatisticsLogger);

            // One filter instance, built from the application state, is shared by both job
            // processors.
            var readyFilter = new ApplicationReadyFilter(app.ApplicationServices.GetRequiredService<IApplicationState>());

            // The first processor sets only the ready filter, so its queue and concurrency use the
            // JobProcessorOptions defaults. The second runs at most one job at a time from the
            // "download" queue and also applies DownloadTimeFilter, which is built from the user
            // configuration.
            app.UseJobProcessing(new JobProcessorOptions()
            {
                Filters = new[] { readyFilter }
            });
            app.UseJobProcessing(new JobProcessorOptions()
            {
                MaxConcurrentJobs = 1,
                Queues = new[] { "download" },
                Filters = new IBackgroundProcessFilter[]
                {
                    readyFilter,
                    new DownloadTimeFilter(userConfig, loggerFactory.CreateLogger<DownloadTimeFilter>())
                }
            });

            // Handlers are scanned in three assemblies: this one, the sockets implementation
            // assembly and the assembly holding CachePopulatorService.
            app.ApplicationServices.ScanForHandlers(typeof(Startup).Assembly);
            app.ApplicationServices.ScanForHandlers(typeof(SocketCommunicationService).Assembly);
            app.ApplicationServices.ScanForHandlers(typeof(CachePopulatorService).Assembly);

            // Registered before UseMvc, so this middleware runs ahead of MVC in the pipeline; the
            // version header value comes from the application information singleton.
            app.UseDefaultHeaders(new DefaultHeadersMiddlewareOptions()
            {
                DefaultHeaders =
                {
                    { "x-localcache-version", app.ApplicationServices.GetRequiredService<IApplicationInformation>().Version }
                }
            });

            app.UseMvc();

            communicationService.OnReadyAsync += () =>
            {
                appState.Ready();
                return Task.CompletedTask;
            };

            // Enable forwards its event args to ApplicationLifetime; disable passes only the
            // service provider.
            appState.OnEnable += (sender, args) =>
            {
                ApplicationLifetime.OnEnable(app.ApplicationServices, args);
            };

            appState.OnDisable += (sender, args) =>
            {
                ApplicationLifetime.OnDisable(app.ApplicationServices);
            };

            appState.OnReadyAsync += (sender, args) =>
            {
                return ApplicationLifetime.OnReadyAsync(app.ApplicationServices);
            };

            var msgSender = app.ApplicationServices.GetRequiredService<IServerMessageSender>();
            var networkService = app.ApplicationServices.GetRequiredService<INetworkingService>();

            // Each IP change sends the new address together with the plain and secure ports, both
            // read from the networking service at that moment.
            networkService.OnIpAddressChange += (sender, args) =>
            {
                msgSender.SendLocalIp(args.IpAddress, networkService.Port, networkService.SecurePort);
            };

            // Reporting receives the ApplicationStopping token, which is cancelled when shutdown
            // begins.
            app.ApplicationServices.StartReporting(applicationLifetime.ApplicationStopping);
        }

        /// <summary>
        /// Registers process gauges on the global statistics context.
        /// </summary>
        private static void AddMetrics(IStatisticsLogger statisticsLogger)
        {
            AddProcessMetrics(statisticsLogger.Global);
        }

        private static void AddProcessMetrics(IStatisticsLoggerContext statisticsLogger)
        {
            // All gauges share one Process object. The memory and CPU gauges call Refresh before
            // reading because Process caches its values after the first read; Uptime reads only
            // StartTime, which does not change.
            var process = Process.GetCurrentProcess();

            // Uptime is local now minus the process start time, truncated to whole seconds: a
            // start 90.7 s ago reports 90.
            statisticsLogger.CreateGauge("Uptime", Unit.Seconds).Set(() => (long)(DateTime.Now - process.StartTime).TotalSeconds);
            statisticsLogger.CreateGauge("Memory Usage Physical", Unit.Bytes).Set(() => { process.Refresh(); return process.WorkingSet64; });
            statisticsLogger.CreateGauge("Memory Usage Private", Unit.Bytes).Set(() => { process.Refresh(); return process.PrivateMemorySize64; });
            statisticsLogger.CreateGauge("Processor Time User", Unit.Seconds).Set(() => { process.Refresh(); return process.UserProcessorTime.TotalSeconds; });
            statisticsLogger.CreateGauge("Processor Time System ", Unit.Seconds).Set(() => { process.Refresh(); return process.PrivilegedProcessorTime.TotalSeconds; });
        }

        internal static string GetWithoutPath(string url)
        {
            var uri = new Uri(url);

            var final = uri.Scheme + "://" + uri.Host;

            if(uri.Port != 80 && uri.Port != 443)
            {
                final += ":" + uri.Port.ToString();
            }

            return final;
        }
    }
}
