/*
 * Builds evictors from a type name and context string, using creator functions registered per type
 * name.
 */
using Microsoft.Extensions.DependencyInjection;
using System;

namespace ElvaRia.LocalCache.Caching.Eviction
{
    public interface IEvictorFactory<T>
    {
        IEvictor<T> Create(string type, string context);

        void RegisterEvictor(string type, Func<IServiceProvider, string, IEvictor<T>> createFunc);
    }
}
