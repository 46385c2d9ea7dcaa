/*
 * Shape of a job record in LiteDB and of its JSON-encoded arguments.
 */
using System;
using System.Collections.Generic;

namespace ElvaRia.LocalCache.JobProcessing.Storage.LiteDb
{
        class LiteDbJobData
    {
        public string Id { get; set; }
        public int JobState { get; set; }
        public string Queue { get; set; }
        /// <summary>
        /// Null means available; set when a fetch claims the job and cleared again by requeue.
        /// </summary>
        public DateTimeOffset? DequeuedTime { get; set; }
        public DateTimeOffset RunAt { get; set; }
        public DateTimeOffset EnqueuedTime { get; set; }
        public JobMethodData MethodData { get; set; }
        public List<LiteDbJobArgument> Arguments { get; set; }
    }
         class LiteDbJobArgument
    {
        public string Json { get; set; }
        /// <summary>
        /// A null Type marks a null argument.
        /// </summary>
        public string Type { get; set; }
    }
}
