using System;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.JobProcessing.Storage;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.JobProcessing.Activation
{
    /// <summary>
    /// Invokes a fetched job's method on an instance from the activator with the stored arguments. A job that
    /// succeeds leaves the queue; one that fails is marked Failed and goes back to the queue when disposed.
    /// </summary>
    class JobRunner : IJobRunner
    {
        private readonly IJobActivator _jobActivator;
        private readonly ILogger<JobRunner> _logger;

        public JobRunner(IJobActivator jobActivator, ILogger<JobRunner> logger)
        {
            _jobActivator = jobActivator;
            _logger = logger;
        }

        public void Run(IFetchedJob fetchedJob, CancellationToken cancellationToken)
        {
            var job = fetchedJob.Job;
            _logger.LogDebug("Running job {Name}", fetchedJob.DisplayName);
            fetchedJob.SetState(JobState.Processing);
            try
            {
                using (var scope = _jobActivator.BeginScope())
                {
                    var instance = job.Method.IsStatic ? null : scope.Resolve(job.Type);
                    var parameters = job.Method.GetParameters();
                    var args = parameters.Select((p, i) => p.ParameterType == typeof(IJobCancellationToken)
                        ? new JobCancellationToken(cancellationToken)
                        : job.Args[i]).ToArray();

                    object result;
                    try
                    {
                        result = job.Method.Invoke(instance, args);
                    }
                    catch (TargetInvocationException e) when (e.InnerException != null)
                    {
                        throw e.InnerException;
                    }

                    (result as Task)?.GetAwaiter().GetResult();
                }
            }
            catch (Exception exception)
            {
                _logger.LogError(exception, "Job {Name} failed", fetchedJob.DisplayName);
                fetchedJob.SetState(JobState.Failed);
                return;
            }

            fetchedJob.SetState(JobState.Succeeded);
            fetchedJob.RemoveFromQueue();
        }
    }
}
