/*
 * Tracks items of type T for eviction: mark, take next candidate, remove, clear, and time-limited
 * locks.
 */
namespace ElvaRia.LocalCache.Caching.Eviction
{
    public interface IEvictor<T>
    {
        void Mark(T item);

        bool TryGetNext(out IEvictorItem<T> item);

        bool Remove(T item);

        void Clear();

        bool Unlock(T item);

        bool Lock(T item, System.TimeSpan lockExpiry);
    }
}
