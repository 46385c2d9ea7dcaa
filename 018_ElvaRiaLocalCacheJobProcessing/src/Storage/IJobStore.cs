using System;
using System.Collections.Generic;
using System.Threading;

namespace ElvaRia.LocalCache.JobProcessing.Storage
{
    /// <summary>
    /// Persistent queue of jobs. FetchNext hands each due job to one worker only.
    /// </summary>
    interface IJobStore : IDisposable
    {
        string Create(string queue, Job job, DateTimeOffset runAt);
        IFetchedJob FetchNext(string[] queues, CancellationToken cancellationToken);
        IEnumerable<string> GetJobs(JobState jobState);
        IFetchedJob GetJob(string id);
    }
}
