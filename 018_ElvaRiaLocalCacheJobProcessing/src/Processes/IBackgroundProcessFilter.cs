namespace ElvaRia.LocalCache.JobProcessing.Processes
{
    /// <summary>
    /// A job processor takes jobs only while every one of its filters answers true.
    /// </summary>
    public interface IBackgroundProcessFilter
    {
        bool ShouldRun();
    }
}
