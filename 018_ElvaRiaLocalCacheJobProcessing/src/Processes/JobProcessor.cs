using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using ElvaRia.LocalCache.JobProcessing.Activation;
using ElvaRia.LocalCache.JobProcessing.Storage;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.JobProcessing.Processes
{
    /// <summary>
    /// Runs MaxConcurrentJobs workers, each taking due jobs of the queues from the store one at a time while all
    /// filters allow it.
    /// </summary>
    class JobProcessor : IDisposable
    {
        private static readonly TimeSpan PollInterval = TimeSpan.FromSeconds(1);

        private readonly IJobStore _jobStore;
        private readonly IJobRunner _jobRunner;
        private readonly ILogger _logger;
        private readonly JobProcessorOptions _options;
        private readonly CancellationTokenSource _shutdown = new CancellationTokenSource();
        private readonly List<Thread> _workers = new List<Thread>();

        public JobProcessor(IJobStore jobStore, IJobRunner jobRunner, ILoggerFactory loggerFactory, JobProcessorOptions options)
        {
            _jobStore = jobStore;
            _jobRunner = jobRunner;
            _logger = loggerFactory.CreateLogger<JobProcessor>();
            _options = options ?? new JobProcessorOptions();
        }

        public void Start()
        {
            var context = new BackgroundProcessContext(_shutdown.Token);
            for (var i = 0; i < Math.Max(1, _options.MaxConcurrentJobs); i++)
            {
                var worker = new Thread(() => Work(context)) { IsBackground = true, Name = $"JobProcessor {string.Join(",", _options.Queues)} #{i}" };
                _workers.Add(worker);
                worker.Start();
            }
        }

        private bool ShouldRun() => (_options.Filters ?? Enumerable.Empty<IBackgroundProcessFilter>()).All(f => f.ShouldRun());

        private void Work(BackgroundProcessContext context)
        {
            while (!context.IsShutdownRequested)
            {
                try
                {
                    if (!ShouldRun())
                    {
                        context.Wait(PollInterval);
                        continue;
                    }

                    // Disposing a job that was neither removed nor requeued puts it back in its queue.
                    using (var fetchedJob = _jobStore.FetchNext(_options.Queues, context.CancellationToken))
                    {
                        if (ShouldRun())
                        {
                            _jobRunner.Run(fetchedJob, context.CancellationToken);
                        }
                    }
                }
                catch (Exception) when (context.IsShutdownRequested)
                {
                    return;
                }
                catch (Exception exception)
                {
                    _logger.LogError(exception, "Job processing failed");
                    context.Wait(PollInterval);
                }
            }
        }

        public void Stop()
        {
            _shutdown.Cancel();
        }

        public void Dispose()
        {
            Stop();
            foreach (var worker in _workers)
            {
                worker.Join(TimeSpan.FromSeconds(10));
            }
        }
    }
}
