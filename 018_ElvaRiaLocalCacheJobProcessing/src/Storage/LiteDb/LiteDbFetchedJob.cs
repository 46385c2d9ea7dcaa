/*
 * Represents one job claimed from the LiteDB store and settles its fate on disposal: unless the
 * caller removed it from the queue or already requeued it, Dispose requeues it so a later fetch
 * can claim it again.
 */
namespace ElvaRia.LocalCache.JobProcessing.Storage.LiteDb
{
    class LiteDbFetchedJob : IFetchedJob
    {
        private readonly LiteDbJobStore.LiteDbJobContext _context;
        private readonly object _lock = new object();
        private bool _removedFromQueue;
        private bool _requeued;
        private bool _disposed;

        public LiteDbFetchedJob(string id, Job job, LiteDbJobStore.LiteDbJobContext context)
        {
            _context = context;
            Id = id;
            Job = job;
        }

        public string Id { get; }
        
        public string DisplayName => $"{Job.FunctionName} ({Id})";
        
        public Job Job { get; }

        /// <summary>
        /// Only sets a flag; the record keeps its dequeue time, so it won't be fetched again.
        /// </summary>
        public void RemoveFromQueue()
        {
            lock (_lock)
            {
                _removedFromQueue = true;
            }
        }

        public void Requeue()
        {
            lock (_lock)
            {
                _context.Requeue();
                _requeued = true;
            }
        }


        /// <summary>
        /// Writes straight through to the store without taking this lock.
        /// </summary>
        public void SetState(JobState state)
        {
            _context.SetState(state);
        }
        
        public void Dispose()
        {
            if (_disposed)
            {
                return;
            }

            _disposed = true;
            
            // The lock is reentrant, so the nested Requeue call does not block on it.
            lock (_lock)
            {
                // If the job was not successfully completed, we need to re-queue
                if (!_removedFromQueue && !_requeued)
                {
                    Requeue();
                }
            }
        }
    }
}
