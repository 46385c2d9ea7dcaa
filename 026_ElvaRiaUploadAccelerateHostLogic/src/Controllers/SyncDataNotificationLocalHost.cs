/*
 * Hosts LocalLibrarySyncDataNotificationService at the address ServiceAddresses.Get builds from
 * ServerUri and "LibrarySyncDataNotificationService/". It is opened only while this instance holds
 * the named mutex for its HostId.
 */
using System;
using System.ServiceModel;
using ElvaRia.Upload.Accelerate.Services;

namespace ElvaRia.Upload.Accelerate.HostLogic.Controllers
{
    internal class SyncDataNotificationLocalHost : SingletonLocalHost
    {
        protected override void CreateAndStartHost()
        {
            Uri serviceServerUri = ServiceAddresses.Get(ServerUri, "LibrarySyncDataNotificationService/");

            host = new ServiceHost(typeof(LocalLibrarySyncDataNotificationService), serviceServerUri);

            host.Open();
        }

        public SyncDataNotificationLocalHost(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            // The runtime type name is what appears in the base class's "unable to start hosting"
            // log entry.
            HostName = this.GetType().Name;
        }

        ~SyncDataNotificationLocalHost()
        {
            Dispose(false);
        }


    }
}
