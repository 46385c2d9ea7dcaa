using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using ElvaRia.LocalCache.JobProcessing;
using ElvaRia.LocalCache.JobProcessing.Processes;
using ElvaRia.LocalCache.JobProcessing.Storage;
using ElvaRia.Tests.LocalCacheCommon;
using Microsoft.Extensions.DependencyInjection;
using Xunit;

namespace ElvaRia.Tests.LocalCacheJobProcessing
{
    public class JobProcessingTests
    {
        private sealed class Switch : IBackgroundProcessFilter
        {
            public volatile bool On;
            public bool ShouldRun() => On;
        }

        private static IJobStore Store(JobHost host) => host.Services.GetRequiredService<IJobStore>();

        [Fact]
        public void EnqueuedJobRunsOnceWithItsArgumentsAndLeavesTheQueue()
        {
            using (var temp = new TempFolder())
            using (var host = new JobHost(temp.Path).Use(new JobProcessorOptions()))
            {
                var payload = new Payload { Name = "p", Values = new List<int> { 1, 2 } };
                host.Jobs.Enqueue<Recorder>(r => r.Record("now", null, 6 * 7, payload, JobCancellationToken.ExecutionInstance));

                Assert.True(host.Recorder.WaitFor(1));
                var args = host.Recorder.LastArguments;
                Assert.Null(args[0]);
                Assert.Equal(42, args[1]);
                Assert.Equal(new[] { 1, 2 }, ((Payload)args[2]).Values);
                Assert.False(((IJobCancellationToken)args[3]).IsCancellationRequested);
                Assert.True(SpinWait.SpinUntil(() => Store(host).GetJobs(JobState.Succeeded).Any(), 5000));
                Assert.Empty(Store(host).GetJobs(JobState.Enqueued));
                Assert.Empty(Store(host).GetJobs(JobState.Processing));
                Assert.True(System.IO.File.Exists(temp.Combine("jobs.db")));
                Thread.Sleep(1500);
                Assert.Single(host.Recorder.Calls);
            }
        }

        [Fact]
        public void ScheduledJobWaitsUntilItIsDue()
        {
            using (var temp = new TempFolder())
            using (var host = new JobHost(temp.Path).Use(new JobProcessorOptions()))
            {
                host.Jobs.Schedule<Recorder>(r => r.Slow("later"), TimeSpan.FromSeconds(3), null);
                Thread.Sleep(1500);
                Assert.Empty(host.Recorder.Calls);
                Assert.True(host.Recorder.WaitFor(1));
            }
        }

        [Fact]
        public void FiltersHoldEveryJobAndOneWorkerRunsOneAtATime()
        {
            using (var temp = new TempFolder())
            using (var host = new JobHost(temp.Path))
            {
                var open = new Switch();
                host.Use(new JobProcessorOptions { MaxConcurrentJobs = 1, Queues = new[] { "download" }, Filters = new IBackgroundProcessFilter[] { new Switch { On = true }, open } });
                host.Jobs.Enqueue<Recorder>(r => r.Slow("a"), "download");
                host.Jobs.Enqueue<Recorder>(r => r.Slow("b"), "download");
                host.Jobs.Enqueue<Recorder>(r => r.Slow("other queue"));
                Thread.Sleep(1500);
                Assert.Empty(host.Recorder.Calls);

                open.On = true;
                Assert.True(host.Recorder.WaitFor(2));
                Assert.Equal(1, host.Recorder.MaxRunning);
                Thread.Sleep(500);
                Assert.Equal(2, host.Recorder.Calls.Count);
            }
        }

        [Fact]
        public void QueuesAreTakenInOrderThenByRunTime()
        {
            using (var temp = new TempFolder())
            using (var host = new JobHost(temp.Path))
            {
                host.Jobs.Schedule<Recorder>(r => r.Slow("default 2"), DateTimeOffset.UtcNow.AddMinutes(-1));
                host.Jobs.Schedule<Recorder>(r => r.Slow("default 1"), DateTimeOffset.UtcNow.AddMinutes(-2));
                host.Jobs.Enqueue<Recorder>(r => r.Slow("critical"), "critical");
                host.Use(new JobProcessorOptions { MaxConcurrentJobs = 1, Queues = new[] { "critical", "default" } });

                Assert.True(host.Recorder.WaitFor(3));
                Assert.Equal(new[] { "critical", "default 1", "default 2" }, host.Recorder.Calls);
            }
        }

        [Fact]
        public void FailedJobGoesBackToTheQueue()
        {
            using (var temp = new TempFolder())
            using (var host = new JobHost(temp.Path).Use(new JobProcessorOptions { MaxConcurrentJobs = 1 }))
            {
                host.Jobs.Enqueue<Recorder>(r => r.Fail("x"));
                Assert.True(host.Recorder.WaitFor(2));
                Assert.Empty(Store(host).GetJobs(JobState.Succeeded));
            }
        }

        [Fact]
        public void JobsSurviveAReopenAndAClosedStoreThrows()
        {
            using (var temp = new TempFolder())
            {
                var first = new JobHost(temp.Path);
                first.Jobs.Enqueue<Recorder>(r => r.Slow("kept"));
                first.Dispose();
                Assert.Throws<ObjectDisposedException>(() => Store(first).Create("default", null, DateTimeOffset.UtcNow));

                using (var second = new JobHost(temp.Path).Use(new JobProcessorOptions()))
                    Assert.True(second.Recorder.WaitFor(1));
            }
        }

        [Fact]
        public void BadJobsAreRejected()
        {
            using (var temp = new TempFolder())
            using (var host = new JobHost(temp.Path))
            {
                Assert.Throws<ArgumentException>(() => host.Jobs.Enqueue<Recorder>(r => r.TaskProperty));
                Assert.Throws<JobProcessorException>(() => JobHelper.GetJobMethod(new JobMethodData { TypeName = "No.Such.Type, Nowhere", MethodName = "Run", ParameterTypes = new string[0] }));
                Assert.Throws<JobProcessorException>(() => JobHelper.GetJobMethod(new JobMethodData { TypeName = typeof(Recorder).AssemblyQualifiedName, MethodName = "Missing", ParameterTypes = new string[0] }));
            }
        }
    }
}
