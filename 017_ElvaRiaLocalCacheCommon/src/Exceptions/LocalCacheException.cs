using System;

namespace ElvaRia.LocalCache.Common.Exceptions
{
    /// <summary>
    /// Base of the LocalCache family's own exceptions.
    /// </summary>
    public class LocalCacheException : Exception
    {
        public LocalCacheException(string message) : base(message)
        {
        }
    }
}
