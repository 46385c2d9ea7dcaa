/*
 * Starts and stops the web host in a fixed order around the ApplicationLifetime hooks, and exposes
 * a token that is cancelled once the engine has stopped. Start must run before Stop, since Stop
 * disposes the host.
 */
using System;
using System.Threading;
using ElvaRia.LocalCache.Common.Initializer;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache
{
    public class LocalCacheEngine
    {
        private readonly IWebHost _webHost;
        private readonly Initializer _initializer;
        private readonly CancellationTokenSource _applicationStopped;
        private readonly ILogger _logger;
        public IServiceProvider ServiceProvider;

        public LocalCacheEngine(IWebHost webHost, Initializer initializer)
        {
            ServiceProvider = webHost.Services;
            var loggerFactory = ServiceProvider.GetRequiredService<ILoggerFactory>();
            _logger = loggerFactory.CreateLogger<ILogger<LocalCacheEngine>>();

            _webHost = webHost;
            _initializer = initializer;
            _applicationStopped = new CancellationTokenSource();
        }

        public void Start()
        {
            _logger.LogDebug("Starting Local Cache Engine...");
            // Every initializer has to finish, blocking this thread, before any lifetime hook or
            // the host starts.
            _initializer.InitializeAllAsync(ServiceProvider).Wait();

            ApplicationLifetime.OnStarting(ServiceProvider, _webHost.ServerFeatures);
            _webHost.Start();
            // Runs after Start because the server addresses that OnStarted reads are filled in
            // when the server binds.
            ApplicationLifetime.OnStarted(ServiceProvider, _webHost.ServerFeatures);

            _logger.LogDebug("Local Cache Engine started");
        }

        public void Stop()
        {
            _logger.LogDebug("Stopping Local Cache Engine...");

            // Runs before the host is disposed, so the communication service is still reachable
            // for a graceful shutdown.
            ApplicationLifetime.OnStopping(ServiceProvider);

            _webHost.Dispose();
            // Cancelled only after the host is disposed, so anything waiting on ApplicationStopped
            // wakes once the host is gone.
            _applicationStopped.Cancel();

            ApplicationLifetime.OnStopped(ServiceProvider);

            _logger.LogDebug("Local Cache Engine stopped");
        }

        public CancellationToken ApplicationStopped => _applicationStopped.Token;
    }
}
