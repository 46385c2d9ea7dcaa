/*
 * Completion state of a cached object, Incomplete or Completed, stored as a byte.
 */
namespace ElvaRia.LocalCache.Caching.Models
{
    public enum CacheStatus : byte
    {
        Incomplete = 1,
        Completed = 2
    }
}
