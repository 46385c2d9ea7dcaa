using System;

namespace ElvaRia.LocalCache.JobProcessing.Storage
{
    /// <summary>
    /// A job taken from the queue by one worker.
    /// </summary>
    interface IFetchedJob : IDisposable
    {
        string Id { get; }
        string DisplayName { get; }
        Job Job { get; }
        void RemoveFromQueue();
        void Requeue();
        void SetState(JobState state);
    }
}
