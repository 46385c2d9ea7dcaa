using System;
using ElvaRia.Library.Api.Client.Interfaces;

namespace ElvaRia.Library.Api.Client.Controllers.Factories
{
    public static class HeartbeatApiClientFactory
    {
        private static string _defaultEndpoint;

        static HeartbeatApiClientFactory()
        {
            _defaultEndpoint = Properties.Settings.Default.HeartbeatApiEndpoint;
        }

        public static IHeartbeatApiClient CreateServiceClient(IServiceProvider parentProvider)
        {
            return new HeartbeatApiClient(parentProvider, _defaultEndpoint);
        }
    }
}
