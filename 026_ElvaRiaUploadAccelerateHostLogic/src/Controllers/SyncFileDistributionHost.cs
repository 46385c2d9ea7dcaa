/*
 * Hosts LocalSyncFileConversionDistributionService at the address ServiceAddresses.Get builds from
 * ServerUri and "LibrarySyncFileDistributionService/". The base class decides, through the HostId
 * mutex, whether this process may open it.
 */
using System;
using System.ServiceModel;
using ElvaRia.Upload.Accelerate.Services;

namespace ElvaRia.Upload.Accelerate.HostLogic.Controllers
{
    internal class SyncFileDistributionHost: SingletonLocalHost
    {
        protected override void CreateAndStartHost()
        {
            Uri serviceServerUri = ServiceAddresses.Get(ServerUri, "LibrarySyncFileDistributionService/");

            host = new ServiceHost(typeof(LocalSyncFileConversionDistributionService), serviceServerUri);

            host.Open();
        }

        public SyncFileDistributionHost(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            // The runtime type name is what appears in the base class's "unable to start hosting"
            // log entry.
            HostName = this.GetType().Name;
        }

        ~SyncFileDistributionHost()
        {
            Dispose(false);
        }

    }
}
