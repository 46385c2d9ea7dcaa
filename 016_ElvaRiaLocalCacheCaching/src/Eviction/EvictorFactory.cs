using System;
using System.Collections.Concurrent;
using ElvaRia.LocalCache.Caching.Exceptions;

namespace ElvaRia.LocalCache.Caching.Eviction
{
    public class EvictorFactory<T> : IEvictorFactory<T>
    {
        private readonly ConcurrentDictionary<string, Func<IServiceProvider, string, IEvictor<T>>> _evictors =
            new ConcurrentDictionary<string, Func<IServiceProvider, string, IEvictor<T>>>(StringComparer.OrdinalIgnoreCase);
        private readonly IServiceProvider _serviceProvider;

        public EvictorFactory(IServiceProvider serviceProvider)
        {
            _serviceProvider = serviceProvider;
        }

        public IEvictor<T> Create(string type, string context)
        {
            if (type == null || !_evictors.TryGetValue(type, out var createFunc))
                throw new CachingException("Unknown evictor type " + type);
            return createFunc(_serviceProvider, context);
        }

        public void RegisterEvictor(string type, Func<IServiceProvider, string, IEvictor<T>> createFunc)
        {
            _evictors[type] = createFunc;
        }
    }
}
