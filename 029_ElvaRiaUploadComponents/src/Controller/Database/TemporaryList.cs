/*
 * Holds keyed items in a private MemoryCache, which drops each entry once it has gone unused for
 * the sliding expiry time (one minute by default). Each entry is stored with the current
 * CacheItemPolicy. Its removal callback raises ItemDisposing, disposes the value if it is
 * IDisposable, then raises ItemDisposed. SetItem and changes to SlidingExpiryTime are serialized
 * through dataAccessToken, and Dispose disposes the cache itself.
 */
using ElvaRiaPackageUtil.Log;
using System;
using System.Collections.Generic;
using System.Runtime.Caching;

namespace ElvaRia.Upload.Components.Controller.Database
{
    public class TemporaryList<T> : IDisposable
    {
        private bool disposed;

        private TimeSpan slidingExpiryTime;
        private int dataAccessToken;

        /// <summary>
        /// Used by every later SetItem call. Replacing it affects only entries added afterwards,
        /// not ones already cached.
        /// </summary>
        private CacheItemPolicy cacheItemPolicy;
        private MemoryCache cachedItems;

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);

            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Any error from disposing the cache is swallowed, and the finally block clears the field
        /// either way.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposed)
                return;

            // Always dispose unmanaged resources here.

            var cache = this.cachedItems;

            try
            {
                if (cache != null)
                {
                    cache.Dispose();
                }
            }
            catch
            {
            }
            finally
            {
                this.cachedItems = null;
            }

            disposed = (true);
        }

        #endregion

        #region Events

        public event EventHandler<TemporaryListEventArgs<T>> ItemDisposing;
        public event EventHandler<TemporaryListEventArgs<T>> ItemDisposed;

        #endregion

        #region Constructors

        public TemporaryList(string id)
        {
            dataAccessToken = 0;

            // One minute: an entry not accessed for a minute is evicted and goes through the
            // removal callback.
            slidingExpiryTime = new TimeSpan(0, 1, 0);
            cacheItemPolicy = CreateCacheItemPolicy(slidingExpiryTime);

            cachedItems = new MemoryCache(id);
        }

        #endregion

        #region Properties

        public TimeSpan SlidingExpiryTime
        {
            get { return slidingExpiryTime; }
            set
            {
                ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);

                try
                {
                    if (slidingExpiryTime != value)
                    {
                        slidingExpiryTime = value;
                        cacheItemPolicy = CreateCacheItemPolicy(value);
                    }
                }
                finally
                {
                    ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
                }
            }
        }

        #endregion

        #region Operations

        /// <summary>
        /// Returns default(T) for a missing key, for example 0 for int or null for a class type.
        /// Reading an entry restarts its sliding expiry.
        /// </summary>
        public T GetItem(string key)
        {
            var cachedItem = cachedItems.GetCacheItem(key);
            if (cachedItem != null && cachedItem.Value != null)
            {
                return (T)cachedItem.Value;
            }
            return default(T);
        }

        /// <summary>
        /// AddOrGetExisting keeps the first value for a key. SetItem("a", x) followed by
        /// SetItem("a", y) leaves x cached, and y is neither stored nor disposed.
        /// </summary>
        public void SetItem(string key, T item)
        {
            ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);

            try
            {
                var previousValue = cachedItems.AddOrGetExisting(key, item, cacheItemPolicy);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }

        /// <summary>
        /// Removing a cached entry runs the policy's removal callback, so its value is announced
        /// and disposed just as on expiry.
        /// </summary>
        public void RemoveItem(string key)
        {
            cachedItems.Remove(key);
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// The callback captures this instance, so the events reach this list's handlers. Any
        /// exception from a handler or from Dispose is swallowed so eviction can finish.
        /// ItemDisposed receives the same object, by then already disposed.
        /// </summary>
        private CacheItemPolicy CreateCacheItemPolicy(TimeSpan slidingExpiryTime)
        {
            var p = new CacheItemPolicy();

            p.RemovedCallback = args =>
            {
                try
                {
                    if (args.CacheItem == null) return;

                    if (args.CacheItem.Value == null) return;

                    var value = (T)args.CacheItem.Value;

                    OnItemDisposing(new TemporaryListEventArgs<T>() { Data = value });

                    if (value is IDisposable) ((IDisposable)args.CacheItem.Value).Dispose();

                    OnItemDisposed(new TemporaryListEventArgs<T>() { Data = value });
                }
                catch
                {
                }
            };
            p.SlidingExpiration = slidingExpiryTime;

            return p;
        }

        /// <summary>
        /// Copies the delegate first, so a handler unsubscribed on another thread between the check
        /// and the call cannot cause a null invocation.
        /// </summary>
        private void OnItemDisposing(TemporaryListEventArgs<T> e)
        {
            EventHandler<TemporaryListEventArgs<T>> handler = ItemDisposing;
            if (handler != null) handler(this, e);
        }

        private void OnItemDisposed(TemporaryListEventArgs<T> e)
        {
            EventHandler<TemporaryListEventArgs<T>> handler = ItemDisposed;
            if (handler != null) handler(this, e);
        }

        #endregion
    }
}
