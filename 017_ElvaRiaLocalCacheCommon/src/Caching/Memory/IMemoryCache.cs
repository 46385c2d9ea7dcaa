namespace ElvaRia.LocalCache.Common.Caching.Memory
{
    /// <summary>
    /// Expiring cache kept in process memory.
    /// </summary>
    public interface IMemoryCache : ICache
    {
    }
}
