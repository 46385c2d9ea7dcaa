using System;
using System.Collections.Generic;

namespace ElvaRia.LocalCache.Caching.Eviction
{
    /// <summary>
    /// Least frequently used with dynamic aging: an item's priority is the cache age plus its use
    /// count, the lowest priority goes first, and each eviction raises the age to the evicted item's
    /// priority so that items used often long ago do not stay for ever. Locked items and items
    /// already handed out are skipped.
    /// </summary>
    public class LfudaEvictor<T> : IEvictor<T>
    {
        private readonly object _sync = new object();
        private readonly Dictionary<T, Entry> _entries = new Dictionary<T, Entry>();
        private double _age;

        public void Mark(T item)
        {
            lock (_sync)
            {
                if (!_entries.TryGetValue(item, out var entry))
                {
                    entry = new Entry();
                    _entries.Add(item, entry);
                }

                entry.Frequency++;
                entry.Priority = _age + entry.Frequency;
            }
        }

        public bool TryGetNext(out IEvictorItem<T> item)
        {
            lock (_sync)
            {
                var now = DateTime.UtcNow;
                var found = false;
                var next = default(KeyValuePair<T, Entry>);
                foreach (var kvp in _entries)
                {
                    if (kvp.Value.HandedOut || kvp.Value.LockedUntil > now) continue;
                    if (!found || kvp.Value.Priority < next.Value.Priority)
                    {
                        next = kvp;
                        found = true;
                    }
                }

                if (!found)
                {
                    item = null;
                    return false;
                }

                next.Value.HandedOut = true;
                item = new EvictorItem(this, next.Key);
                return true;
            }
        }

        public bool Remove(T item)
        {
            lock (_sync)
            {
                if (!_entries.TryGetValue(item, out var entry)) return false;
                if (entry.HandedOut)
                {
                    _age = Math.Max(_age, entry.Priority);
                }

                return _entries.Remove(item);
            }
        }

        public void Clear()
        {
            lock (_sync)
            {
                _entries.Clear();
                _age = 0;
            }
        }

        /// <summary>
        /// An item that was never marked (created permanent) is taken in, so it becomes evictable.
        /// </summary>
        public bool Unlock(T item)
        {
            lock (_sync)
            {
                if (!_entries.TryGetValue(item, out var entry))
                {
                    Mark(item);
                    return true;
                }

                entry.LockedUntil = DateTime.MinValue;
                return true;
            }
        }

        public bool Lock(T item, TimeSpan lockExpiry)
        {
            lock (_sync)
            {
                if (!_entries.TryGetValue(item, out var entry)) return false;
                var now = DateTime.UtcNow;
                entry.LockedUntil = lockExpiry <= TimeSpan.Zero ? now
                    : lockExpiry >= DateTime.MaxValue - now ? DateTime.MaxValue : now + lockExpiry;
                return true;
            }
        }

        private void Release(T item)
        {
            lock (_sync)
            {
                if (_entries.TryGetValue(item, out var entry)) entry.HandedOut = false;
            }
        }

        private class Entry
        {
            public long Frequency;
            public double Priority;
            public DateTime LockedUntil = DateTime.MinValue;
            public bool HandedOut;
        }

        private class EvictorItem : IEvictorItem<T>
        {
            private readonly LfudaEvictor<T> _evictor;

            public EvictorItem(LfudaEvictor<T> evictor, T item)
            {
                _evictor = evictor;
                Item = item;
            }

            public T Item { get; }

            public bool Remove() => _evictor.Remove(Item);

            public void Dispose() => _evictor.Release(Item);
        }
    }
}
