using System;

namespace ElvaRia.LocalCache.Common.Caching
{
    /// <summary>
    /// Removes expired items at most once per scan frequency, when the cache is used.
    /// </summary>
    public abstract class BaseExpirationCache<T> : IDisposable where T : BaseExpirationCache<T>
    {
        private readonly TimeSpan _scanFrequency;
        private readonly object _scanLock = new object();
        private DateTime _lastScan = DateTime.MinValue;
        private bool _disposed;

        protected BaseExpirationCache(TimeSpan scanFrequency)
        {
            _scanFrequency = scanFrequency;
        }

        protected void CheckDisposed()
        {
            if (_disposed)
                throw new ObjectDisposedException(typeof(T).FullName);
        }

        protected void ScanForExpiredItems()
        {
            var now = DateTime.UtcNow;
            lock (_scanLock)
            {
                if (now - _lastScan < _scanFrequency)
                    return;
                _lastScan = now;
            }
            ScanForExpiredItems((T)this, now);
        }

        protected abstract void ScanForExpiredItems(T cache, DateTime now);

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            _disposed = true;
        }
    }
}
