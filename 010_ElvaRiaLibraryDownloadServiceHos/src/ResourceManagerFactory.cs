/*
 * Creates the local resource manager bound to the given provider.
 */
using ElvaRia.Library.DownloadService.Host.Controllers;
using System;

namespace ElvaRia.Library.DownloadService.Host
{
    static class ResourceManagerFactory
    {
        public static IResourceManager CreateLocalResourceManager(IServiceProvider parentProvider)
        {
            return new LocalResourceManager(parentProvider);
        }
    }
}
