/*
 * Caches online links by tracking code in one dictionary, which is stored under a single key of
 * the process-wide MemoryCache.Default. GetLink and SetLink each first take this instance's access
 * token through ThreadSafeAccessor and then the static CacheSync lock, so the shared dictionary is
 * only read or changed inside that lock. If the token can't be obtained, a read returns null and a
 * write is dropped without notice. The whole dictionary expires at once, counted from when it was
 * first created, after the period read from settings in the constructor.
 */
using ElvaRia.Library.Api.Client;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;
using ElvaRia.Library.Components.Host.Properties;
using System.Runtime.Caching;

namespace ElvaRia.Library.Components.Host.Controllers
{
    internal class OnlineLinkCachingManager : IDisposable, IServiceProvider, IOnlineLinkManager
    {
        /// <summary>
        /// Key of the one cache entry that holds every link; all instances in the process share it,
        /// which is why CacheSync is static.
        /// </summary>
        private const string LINK_CACHE_KEY = "Global\\{EF967C57-E3EF-4A93-9DA2-7614235A3FEC}";
        private const int ACCESS_TIMEOUT = 1000;
        private static readonly object CacheSync = new object();

        private bool disposed = false;
        private ServiceContainer services;
        /// <summary>
        /// Token handed by ref to ThreadSafeAccessor; it starts at 0 in the constructor.
        /// </summary>
        private int dataAccessToken;
        /// <summary>
        /// Copied once at construction; zero or a negative value means no absolute expiration is
        /// set.
        /// </summary>
        private int cacheExpiryPeriodInHours;

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    // Exceptions from disposing the container are swallowed, and the flag makes
                    // later calls do nothing.
                    this.services.Dispose();
                }
                catch
                {
                }
                this.disposed = true;
            }
        }

        #endregion IDisposable Members

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null) {
                // The ServiceContainer asks the parent provider given to the constructor when it
                // has no entry of its own.
                return this.services.GetService(serviceType);
            }
            return null;
        }

        #endregion

        #region IOnlineLinkManager Members

        OnlineLink IOnlineLinkManager.GetLink(string trackingCode)
        {
            // ACCESS_TIMEOUT is passed as the wait limit; a caller that times out gets null, the
            // same result as a cache miss.
            bool got = ThreadSafeAccessor.AcquireAccess(ref this.dataAccessToken, ACCESS_TIMEOUT);
            if (!got) {
                return null;
            }
            try
            {
                OnlineLink link;
                lock (CacheSync) {
                    link = GetLinkFromMemoryCache(trackingCode);
                }
                return link;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref this.dataAccessToken);
            }
        }

        void IOnlineLinkManager.SetLink(string trackingCode, OnlineLink link)
        {
            bool got = ThreadSafeAccessor.AcquireAccess(ref this.dataAccessToken, ACCESS_TIMEOUT);
            if (!got) {
                return;
            }
            try {
                if (link != null)  
                {
                    // Links without a PlayLink are ignored, so they never overwrite a cached
                    // entry.
                    if (!string.IsNullOrEmpty(link.PlayLink)) {
                        lock (CacheSync) {
                            SetLinkToMemoryCache(trackingCode, link);
                        }
                    }
                }
            } finally {
                ThreadSafeAccessor.ReturnAccess(ref this.dataAccessToken);
            }
        }

        #endregion

        #region Constructor and finalizer

        public OnlineLinkCachingManager(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.dataAccessToken = 0;
            this.cacheExpiryPeriodInHours = Properties.Settings.Default.OnlineLinkExpiryPeriodInHours;
        }

        ~OnlineLinkCachingManager()
        {
            this.Dispose(false);
        }

        #endregion Constructor and finalizer

        #region Private methods
         
        private void SetLinkToMemoryCache(string trackingCode, OnlineLink link)
        {
            MemoryCache cache = MemoryCache.Default;

            Dictionary<string, OnlineLink> linkDictionary = cache.Get(LINK_CACHE_KEY) as Dictionary<string, OnlineLink>;
            if (linkDictionary == null) {
                CacheItemPolicy policy = new CacheItemPolicy();
                if (this.cacheExpiryPeriodInHours > 0) {
                    // Set only when the dictionary is created. With the default of 12, a
                    // dictionary made at time T is dropped at T plus 12 hours, taking with it
                    // every link added since; later writes don't extend it.
                    policy.AbsoluteExpiration = DateTimeOffset.UtcNow.AddHours(this.cacheExpiryPeriodInHours);
                }
                linkDictionary = new Dictionary<string, OnlineLink>();

                // After this the dictionary is changed in place, so readers see new links through
                // the same reference without it being added again.
                cache.Add(LINK_CACHE_KEY, linkDictionary, policy);
            }

            // Replaces an existing link for the same tracking code instead of throwing on a
            // duplicate key; a null trackingCode throws ArgumentNullException from the dictionary.
            if (linkDictionary.ContainsKey(trackingCode))
            {
                linkDictionary[trackingCode] = link;
            }
            else
            {
                linkDictionary.Add(trackingCode, link);
            }
        }

        private OnlineLink GetLinkFromMemoryCache(string trackingCode)
        {
            MemoryCache cache = MemoryCache.Default;

            // Null here means the entry has expired or nothing has been set yet, and the caller
            // gets null.
            Dictionary<string, OnlineLink> linkDictionary = cache.Get(LINK_CACHE_KEY) as Dictionary<string, OnlineLink>;
            if (linkDictionary == null) {
                return null;
            }

            if (! linkDictionary.ContainsKey(trackingCode)) {
                return null;
            }

            return linkDictionary[trackingCode];
        }

        #endregion Private methods

    }
}
