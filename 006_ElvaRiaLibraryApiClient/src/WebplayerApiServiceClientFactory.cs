/*
 * Creates web player API clients; each call returns a new proxy client bound to a host endpoint
 * that the static constructor reads once from application settings.
 */
using System;
using ElvaRia.Library.Api.Client.Controllers;

namespace ElvaRia.Library.Api.Client
{
    public static class WebplayerApiServiceClientFactory
    {
        #region Fields

        private static string defaultHostEndpoint;

        #endregion Fields

        #region Constructors

        static WebplayerApiServiceClientFactory() {
            // Runs once before first use, so later setting changes are ignored; if it throws,
            // every use of the type throws TypeInitializationException.
            defaultHostEndpoint = Properties.Settings.Default.WebplayerApiServiceHostUri;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Creates the service client.
        /// </summary>
        /// <param name="parentProvider">The parent provider.</param>
        /// <returns>
        /// IWebplayerApiClient
        /// </returns>

        public static IWebplayerApiClient CreateServiceClient(IServiceProvider parentProvider)
        {
          return new WebplayerApiServiceProxyClient(parentProvider, defaultHostEndpoint);
        }

        #endregion
    }
}
