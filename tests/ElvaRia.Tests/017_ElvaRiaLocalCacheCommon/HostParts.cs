using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.Eventer;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Events;
using ElvaRia.Stubs.LocalCacheCloud;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Http.Features;

namespace ElvaRia.Tests.LocalCacheCommon
{
    /// <summary>What the LocalCache test hosts share in place of the web host's parts.</summary>
    public static class HostParts
    {
        /// <summary>The cloud stand-in with its HTTP and TCP (Netty) listeners and the "localcache" client.</summary>
        public static LocalCacheCloudServer StartCloud()
        {
            var cloud = new LocalCacheCloudServer().Start().StartTcp();
            cloud.Clients["localcache"] = "secret";
            return cloud;
        }

        public static async Task WaitFor(Func<bool> condition, int milliseconds)
        {
            var until = DateTime.UtcNow.AddMilliseconds(milliseconds);
            while (!condition())
            {
                if (DateTime.UtcNow > until) throw new TimeoutException("Condition not met in time");
                await Task.Delay(50);
            }
        }
    }

    /// <summary>The web host's lifetime: StopApplication cancels ApplicationStopping; Stopped is the host's to cancel.</summary>
    public sealed class TestLifetime : IApplicationLifetime
    {
        private readonly CancellationTokenSource _stopping = new CancellationTokenSource();
        public readonly CancellationTokenSource Stopped = new CancellationTokenSource();
        public CancellationToken ApplicationStarted => CancellationToken.None;
        public CancellationToken ApplicationStopping => _stopping.Token;
        public CancellationToken ApplicationStopped => Stopped.Token;
        public void StopApplication() => _stopping.Cancel();
    }

    /// <summary>An application builder with the services only (no pipeline), for UseJobProcessing.</summary>
    public sealed class TestApp : IApplicationBuilder
    {
        public IServiceProvider ApplicationServices { get; set; }
        public IFeatureCollection ServerFeatures => null;
        public IDictionary<string, object> Properties { get; } = new Dictionary<string, object>();
        public IApplicationBuilder Use(Func<RequestDelegate, RequestDelegate> middleware) => this;
        public IApplicationBuilder New() => this;
        public RequestDelegate Build() => c => Task.CompletedTask;
    }

    /// <summary>Application paths that all name one data folder.</summary>
    public sealed class DataPaths : IApplicationPaths
    {
        public DataPaths(string data) { Data = data; }
        public string Logs { get; set; }
        public string Cache => Data;
        public string Data { get; }
        public string Base => Data;
        public string Temp => Data;
        public string Backup => Data;
        public string NewUpdate => Data;
        public void CreatePaths() { }
        public IEnumerable<string> GetAllPaths() => new[] { Data };
    }

    public sealed class NoEvents : IEventService
    {
        public void FireAndForget(Event evt) { }
        public Task RaiseEventAsync(Event evt) => Task.CompletedTask;
    }
}
