/*
 * Creates the client's record manager as a RemoteGeneralRecordManager that looks up services
 * through the given provider and has its HostUri set to the given host URI.
 */
namespace ElvaRia.Library.DownloadService.Client
{
    using System;
    using ElvaRia.Library.DownloadService.Client.Controllers;

    /// <summary>
    /// Provides factory method to create record manager.
    /// </summary>
    public static class ClientRecordManagerFactory
    {
        public static IRecordManager CreateGeneralRecordManager(IServiceProvider parentProvider, Uri hostUri)
        {
            return new RemoteGeneralRecordManager(parentProvider)
            {
                HostUri = hostUri,
            };
        }
    }
}
