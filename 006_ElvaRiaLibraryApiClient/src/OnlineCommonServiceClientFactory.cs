/*
 * Creates online common service clients, each a new proxy bound to one host endpoint that the
 * static constructor reads from application settings before the type's first use.
 */
using System;
using ElvaRia.Library.Api.Client.Controllers;

namespace ElvaRia.Library.Api.Client
{
    public static class OnlineCommonServiceClientFactory
    {
        private static string _defaultHostEndpoint;

        #region Constructors

        static OnlineCommonServiceClientFactory() {
            // If reading the setting throws, every later use of the type throws
            // TypeInitializationException.
            _defaultHostEndpoint = Properties.Settings.Default.OnlineCommonServiceHostUri;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Creates the service client.
        /// </summary>
        /// <param name="parentProvider">The parent provider.</param>
        /// <returns>
        /// IOnlineCommonService
        /// </returns>
        public static IOnlineCommonService CreateServiceClient(IServiceProvider parentProvider)
        {
          return new OnlineCommonServiceProxyClient(parentProvider, _defaultHostEndpoint);
        }

        #endregion
    }
}
