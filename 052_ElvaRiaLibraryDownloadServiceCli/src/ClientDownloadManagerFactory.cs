/*
 * Creates the client's download manager as a RemoteGeneralDownloadManager that resolves services
 * through the given provider and has its HostUri set to the given host URI.
 */
namespace ElvaRia.Library.DownloadService.Client
{
    using System;
    using ElvaRia.Library.DownloadService.Client.Controllers;

    public static class ClientDownloadManagerFactory
    {
        public static IDownloadManager CreateGeneralDownloadManager(IServiceProvider parentProvider, Uri hostUri)
        {
            return new RemoteGeneralDownloadManager(parentProvider)
            {
                HostUri = hostUri,
            };
        }
    }
}
