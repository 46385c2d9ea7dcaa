/*
 * How an item is kept: Permanent or Cached, stored as a byte.
 */
namespace ElvaRia.LocalCache.Caching.Models
{
    public enum CacheItemLifestyle : byte
    {
        Permanent = 1,
        Cached = 2
    }
}
