/*
 * Creates domain API clients, each new and bound to one endpoint that is read from application
 * settings when the type is first used.
 */
using System;
using ElvaRia.Library.Api.Client.Controllers;
using ElvaRia.Library.Api.Client.Interfaces;
namespace ElvaRia.Library.Api.Client
{
    public static class DomainApiClientFactory
    {
        private static string _defaultEndpoint;

        #region Parameterized Constructors

        static DomainApiClientFactory()
        {
            // If reading the setting throws, every later use of the type throws
            // TypeInitializationException.
            _defaultEndpoint = Properties.Settings.Default.ElvaRiaDomainApiEndpoint;
        }

        #endregion Parameterized Constructors

        #region Public Methods

        public static IDomainApiClient CreateServiceClient(IServiceProvider parentProvider)
        {
            return new DomainApiClient(parentProvider, _defaultEndpoint);
        }

        #endregion Public Methods
    }
}
