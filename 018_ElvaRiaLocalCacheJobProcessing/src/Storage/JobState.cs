namespace ElvaRia.LocalCache.JobProcessing.Storage
{
    public enum JobState
    {
        Enqueued = 0,
        Processing = 1,
        Succeeded = 2,
        Failed = 3
    }
}
