/*
 * Fetches the single sign-on URL and per-item online URLs from the configured server over a
 * synchronous socket and decodes each reply from XML. The sign-on URL is cached after the first
 * non-null result. It is also written to a string list, whose stored entry serves as the fallback
 * when the server call fails. Both public methods go through the same access token before
 * fetching. Both return null when that access is not granted within the limit.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Net;
using ElvaRia.Library.Components.Controllers;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Client.Controllers
{
    /// <summary>
    /// Retrieves online information, such as: SSO url, video url.
    /// </summary>
    internal class RemoteOnlineInfoManager : IDisposable, IServiceProvider,
        IOnlineInfoManager
    {
        #region Private constants
        /// <summary>
        /// Wait limit handed to ThreadSafeAccessor.AcquireAccess by both public methods.
        /// </summary>
        private const int RETRIEVE_TIME_OUT = 60000;
        #endregion

        #region Public constructors and destructor
        public RemoteOnlineInfoManager(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            dataAccessToken = 0;
            ssoUrlRetrieved = false;
            ssoUrl = null;
            // The list is built from a fixed GUID and named by this type's full name, so every
            // instance gets the same identifiers.
            ssoUrlList = new StringList(new Guid(STRING_LIST_ID)) { Name = this.GetType().FullName };
        }

        ~RemoteOnlineInfoManager()
        {
            this.Dispose(false);
        }
        #endregion

        #region IOnlineInfoManager Members

        /// <summary>
        /// Double-checked caching: the flag is read without the token, then read again after the
        /// token is acquired, so only one thread fetches. The flag is set only when a value was
        /// found, and from then on the cached value is returned forever; after a null a later call
        /// tries the fetch again.
        /// </summary>
        SsoUrl IOnlineInfoManager.GetSsoUrl()
        {
            if (ssoUrlRetrieved)
            {
                return ssoUrl;
            }
            bool hasAccess =
                ThreadSafeAccessor.AcquireAccess(ref dataAccessToken, RETRIEVE_TIME_OUT);
            if (!hasAccess)
            {
                return null;
            }
            try
            {
                if (!ssoUrlRetrieved)
                {
                    ssoUrl = this.GetSsoUrlFromStorageOrService();
                    ssoUrlRetrieved = ssoUrl != null;
                }
                return ssoUrl;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }

        /// <summary>
        /// Not cached: every call goes to the server. It still takes the shared token, so it is
        /// bound by the same wait limit and null result as GetSsoUrl.
        /// </summary>
        OnlineUrl IOnlineInfoManager.GetOnlineUrl(string trackingCode)
        {
            bool hasAccess =
                ThreadSafeAccessor.AcquireAccess(ref dataAccessToken, RETRIEVE_TIME_OUT);
            if (!hasAccess)
            {
                return null;
            }
            try
            {
                return this.GetOnlineUrlFromService(trackingCode);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }

        #endregion

        #region IDisposable and IServiceProvider members
        private bool disposed;
        private ServiceContainer services;
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                }
                disposed = true;
            }
        }

        object System.IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            else
            {
                return null;
            }
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Starts from the stored entry, then prefers a fresh server answer and writes it back as a
        /// one-entry dictionary. Any exception from the service call or the write is swallowed. For
        /// example, with one stored entry and the server down, the stored entry is returned and
        /// GetSsoUrl caches it for good. Errors from reading the list happen outside the try and
        /// reach the caller.
        /// </summary>
        private SsoUrl GetSsoUrlFromStorageOrService()
        {
            SsoUrl ssoUrl = GetSsoUrlFromStorage();
            try
            {
                SsoUrl serviceUrl = this.GetSsoUrlFromService();
                if (serviceUrl != null)
                {
                    ssoUrl = serviceUrl;
                    Dictionary<string, bool> link = new Dictionary<string, bool>();
                    link.Add(serviceUrl.Url, serviceUrl.Available);
                    ssoUrlList.Initialize(link);
                }
            }
            catch { }
            return ssoUrl;
        }

        /// <summary>
        /// Returns null without contacting the server when no endpoint is configured. Otherwise it
        /// sends the command with no parameter and deserializes the reply, and the using block
        /// closes the stream.
        /// </summary>
        private SsoUrl GetSsoUrlFromService()
        {
            var syncSocket = services.GetService<SyncSocket>();
            var settingManager = services.GetService<IServerSettingManager>();
            IPEndPoint endpoint = settingManager.GetServerEndPoint();
            if (endpoint == null)
            {
                return null;
            }
            int command = 38;
            string param = null;
            using (Stream resultStream = syncSocket.GetDataStream(endpoint, command, param))
            {
                return XmlFormatter.Load<SsoUrl>(resultStream);
            }
        }

        /// <summary>
        /// Takes whichever entry the dictionary yields first; an empty list gives null. This class
        /// only ever writes a single-entry dictionary to the list.
        /// </summary>
        private SsoUrl GetSsoUrlFromStorage()
        {
            SsoUrl ssoUrl = null;
            Dictionary<string, bool> ssoUrls = ssoUrlList.GetValues();
            if (ssoUrls.Count > 0)
            {
                var firstPair = ssoUrls.First();

                ssoUrl = new SsoUrl()
                {
                    Available = firstPair.Value,
                    Url = firstPair.Key,
                };
            }
            return ssoUrl;
        }


        /// <summary>
        /// The tracking code is placed in the parameter after "p=" without encoding. For example,
        /// "abc" gives "p=abc", and null gives "p=".
        /// </summary>
        private OnlineUrl GetOnlineUrlFromService(string trackingCode)
        {
            var syncSocket = services.GetService<SyncSocket>();
            var settingManager = services.GetService<IServerSettingManager>();
            IPEndPoint endpoint = settingManager.GetServerEndPoint();
            if (endpoint == null)
            {
                return null;
            }
            int command = 39;
            string param = string.Format("p={0}", trackingCode);
            using (Stream resultStream = syncSocket.GetDataStream(endpoint, command, param))
            {
                return XmlFormatter.Load<OnlineUrl>(resultStream);
            }

        }
        #endregion

        #region Private constants
        /// <summary>
        /// Fixed identifier for the string list created in the constructor.
        /// </summary>
        private const string STRING_LIST_ID = "{61E3BB89-1C59-4B62-AF00-FF7ADE4E7DAD}";
        #endregion

        #region Private member variables
        /// <summary>
        /// Passed by reference to ThreadSafeAccessor by both public methods, so they share one
        /// access token; it starts at zero.
        /// </summary>
        private int dataAccessToken;
        /// <summary>
        /// Becomes true only once a non-null URL is obtained. From then on, ssoUrl is returned
        /// without taking the token.
        /// </summary>
        private bool ssoUrlRetrieved;
        private SsoUrl ssoUrl;
        private StringList ssoUrlList;


        #endregion
    }
}
