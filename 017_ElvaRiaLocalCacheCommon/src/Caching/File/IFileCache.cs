namespace ElvaRia.LocalCache.Common.Caching.File
{
    /// <summary>
    /// Expiring cache kept on disk (cache.db), so its items survive a restart.
    /// </summary>
    public interface IFileCache : ICache
    {
    }
}
