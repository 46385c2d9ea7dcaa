/*
 * Creates online service clients, each a new proxy bound to a host endpoint that the static
 * constructor reads once from application settings.
 */
using System;
using ElvaRia.Library.Api.Client.Controllers;


namespace ElvaRia.Library.Api.Client
{
    public static class OnlineServiceClientFactory
    {
        #region Fields

        private static string defaultHostEndpoint;

        #endregion Fields

        #region Constructors

        static OnlineServiceClientFactory() {
            // Runs once before the first call, so later setting changes are ignored; a failure
            // here makes every use throw TypeInitializationException.
            defaultHostEndpoint = Properties.Settings.Default.OnlineServiceHostUri;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Creates the service client.
        /// </summary>
        /// <param name="parentProvider">The parent provider.</param>
        /// <returns>
        /// IOnlineService
        /// </returns>
        public static IOnlineService CreateServiceClient(IServiceProvider parentProvider)
        {
            return new OnlineServiceProxyClient(parentProvider, defaultHostEndpoint);
        }

        #endregion
    }
}
