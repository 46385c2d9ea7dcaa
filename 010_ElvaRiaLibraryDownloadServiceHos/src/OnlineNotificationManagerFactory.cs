/*
 * Creates the online notification manager bound to the given provider. CreateBasicServices passes
 * it the root container.
 */
using ElvaRia.Library.DownloadService.Host.Controllers;
using System;
using System.Collections.Concurrent;
using System.ServiceModel;

namespace ElvaRia.Library.DownloadService.Host
{
    static class OnlineNotificationManagerFactory
    {
        public static OnlineNotificationManager CreateOnlineNotificationManager(IServiceProvider parentProvider)
        {
            return new OnlineNotificationManager(parentProvider);
        }
    }
}
