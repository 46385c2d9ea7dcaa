using System;
using System.Collections.Generic;

namespace ElvaRia.LocalCache.JobProcessing.Processes
{
    public class JobProcessorOptions
    {
        /// <summary>
        /// Queues in order of priority.
        /// </summary>
        public string[] Queues { get; set; } = { Constants.DefaultQueueName };

        /// <summary>
        /// Number of workers, so the number of jobs that run at once.
        /// </summary>
        public int MaxConcurrentJobs { get; set; } = Environment.ProcessorCount;

        public IEnumerable<IBackgroundProcessFilter> Filters { get; set; } = new IBackgroundProcessFilter[0];
    }
}
