/*
 * Returns a new utility service client per call, passing only the parent provider and no endpoint.
 */
using System;
using ElvaRia.Library.Api.Client.Controllers;


namespace ElvaRia.Library.Api.Client
{
    public static class LibraryUtilityServiceClientFactory
    {
        public static ILibraryUtilityService CreateServiceClient(IServiceProvider parentProvider)
        {
            return new LibraryUtilityServiceProxyClient(parentProvider);
        }
    }
}
