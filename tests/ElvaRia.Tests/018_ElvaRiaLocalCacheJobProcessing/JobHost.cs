using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.JobProcessing;
using ElvaRia.LocalCache.JobProcessing.Processes;
using ElvaRia.Tests.LocalCacheCommon;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;

namespace ElvaRia.Tests.LocalCacheJobProcessing
{
    public class Payload
    {
        public string Name { get; set; }
        public List<int> Values { get; set; }
    }

    /// <summary>The service that the test jobs run on (a singleton of the host's services).</summary>
    public class Recorder
    {
        private int _running;
        public readonly ConcurrentQueue<string> Calls = new ConcurrentQueue<string>();
        public object[] LastArguments;
        public int MaxRunning;
        public volatile int Failures;

        public Task TaskProperty => Task.CompletedTask;

        public void Record(string name, object nothing, int number, Payload payload, IJobCancellationToken token)
        {
            LastArguments = new object[] { nothing, number, payload, token };
            Calls.Enqueue(name);
        }

        public async Task Slow(string name)
        {
            var running = Interlocked.Increment(ref _running);
            if (running > MaxRunning) MaxRunning = running;
            await Task.Delay(300);
            Interlocked.Decrement(ref _running);
            Calls.Enqueue(name);
        }

        public void Fail(string name)
        {
            Calls.Enqueue(name);
            Failures++;
            throw new InvalidOperationException(name);
        }

        public bool WaitFor(int count, int seconds = 15)
        {
            return SpinWait.SpinUntil(() => Calls.Count >= count, TimeSpan.FromSeconds(seconds));
        }
    }

    /// <summary>
    /// The services and application builder of 014's host as far as job processing takes them: AddJobProcessing,
    /// then UseJobProcessing per processor; disposing stops the application as the host does.
    /// </summary>
    public sealed class JobHost : IDisposable
    {
        private readonly TestLifetime _lifetime = new TestLifetime();
        public readonly ServiceProvider Services;
        public readonly Recorder Recorder = new Recorder();

        public JobHost(string dataPath)
        {
            var services = new ServiceCollection();
            services.AddSingleton<ILoggerFactory>(NullLoggerFactory.Instance);
            services.AddSingleton(typeof(ILogger<>), typeof(NullLogger<>));
            services.AddSingleton<IApplicationPaths>(new DataPaths(dataPath));
            services.AddSingleton<IApplicationLifetime>(_lifetime);
            services.AddSingleton(Recorder);
            services.AddJobProcessing();
            Services = services.BuildServiceProvider();
        }

        public IJobService Jobs => Services.GetRequiredService<IJobService>();

        public JobHost Use(JobProcessorOptions options)
        {
            new TestApp { ApplicationServices = Services }.UseJobProcessing(options);
            return this;
        }

        public void Dispose()
        {
            _lifetime.StopApplication();
            _lifetime.Stopped.Cancel();
            Services.Dispose();
        }
    }
}
