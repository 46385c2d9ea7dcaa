/*
 * One eviction candidate: exposes its item, a bool-returning Remove, and Dispose.
 */
using System;

namespace ElvaRia.LocalCache.Caching.Eviction
{
    public interface IEvictorItem<out T> : IDisposable
    {
        T Item { get; }
        bool Remove();
    }
}
