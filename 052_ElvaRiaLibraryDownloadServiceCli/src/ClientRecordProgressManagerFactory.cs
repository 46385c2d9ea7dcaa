/*
 * Creates the record progress manager as a RemoteRecordProgressManager bound only to the given
 * provider; unlike the other factories, it takes no host URI.
 */
namespace ElvaRia.Library.DownloadService.Client
{
    using System;
    using ElvaRia.Library.DownloadService.Client.Controllers;

    public static class ClientRecordProgressManagerFactory
    {
        public static IRecordProgressManager CreateRecordProgressManager(IServiceProvider parentProvider)
        {
            return new RemoteRecordProgressManager(parentProvider);
        }
    }
}
