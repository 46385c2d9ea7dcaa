/*
 * Implements IJobService by capturing each call expression as a Job and writing it to the
 * IJobStore with a UTC run time and a queue name. Enqueue runs at the current time, the Schedule
 * overloads use a given time or a delay, and every path ends in CreateJob.
 */
using System;
using System.Linq.Expressions;
using System.Threading.Tasks;
using ElvaRia.LocalCache.JobProcessing.Storage;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.JobProcessing
{
    public class JobService : IJobService
    {
        private readonly IJobStore _jobStore;
        private readonly ILogger<JobService> _logger;

        /// <summary>
        /// Internal, so the DI factory in AddJobProcessing constructs it.
        /// </summary>
        internal JobService(IJobStore jobStore, ILogger<JobService> logger)
        {
            _jobStore = jobStore;
            _logger = logger;
        }

        public void Enqueue<T>(Expression<Action<T>> method, string queue = Constants.DefaultQueueName)
        {
            var job = Job.FromExpression(method);
            CreateJob(job, DateTimeOffset.UtcNow, queue);
        }

        public void Enqueue<T>(Expression<Func<T, Task>> method, string queue = Constants.DefaultQueueName)
        {
            var job = Job.FromExpression(method);
            CreateJob(job, DateTimeOffset.UtcNow, queue);
        }

        public void Schedule<T>(Expression<Action<T>> method, DateTimeOffset runAt,
            string queue = Constants.DefaultQueueName)
        {
            var job = Job.FromExpression(method);
            CreateJob(job, runAt, queue);
        }

        public void Schedule<T>(Expression<Func<T, Task>> method, DateTimeOffset runAt,
            string queue = Constants.DefaultQueueName)
        {
            var job = Job.FromExpression(method);
            CreateJob(job, runAt, queue);
        }

        public void Schedule<T>(Expression<Action<T>> method, TimeSpan runAfter,
            string queue = Constants.DefaultQueueName)
        {
            // A relative delay becomes an absolute time: a 5-minute runAfter at 12:00 UTC gives
            // runAt 12:05.
            Schedule(method, DateTimeOffset.UtcNow + runAfter, queue);
        }

        public void Schedule<T>(Expression<Func<T, Task>> method, TimeSpan runAfter,
            string queue = Constants.DefaultQueueName)
        {
            Schedule(method, DateTimeOffset.UtcNow + runAfter, queue);
        }

        private void CreateJob(Job job, DateTimeOffset runAt, string queue)
        {
            // The optional parameter default applies only when the argument is omitted; an
            // explicit null also lands in the default queue here.
            queue = queue ?? Constants.DefaultQueueName;
            
            _logger.LogDebug("Creating new job {Name} in queue {Queue} to run at {RunAt}",
                job.FunctionName, queue, runAt);

            // The id that Create returns is not passed back to the caller.
            _jobStore.Create(queue, job, runAt);
        }
    }
}
