/*
 * Hosts LocalSyncReportService at the address ServiceAddresses.Get builds from ServerUri and
 * "AcceleratorSyncReportService/". It is opened only after this instance wins the named mutex, and
 * closed by StopHosting or Dispose.
 */
using System;
using System.ServiceModel;
using ElvaRia.Upload.Accelerate.Services;

namespace ElvaRia.Upload.Accelerate.HostLogic.Controllers
{
    internal class SyncReportLocalHost : SingletonLocalHost
    {
        protected override void CreateAndStartHost()
        {
            Uri serviceServerUri = ServiceAddresses.Get(ServerUri, "AcceleratorSyncReportService/");

            host = new ServiceHost(typeof(LocalSyncReportService), serviceServerUri);

            host.Open();
        }

        public SyncReportLocalHost(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            // The runtime type name is what appears in the base class's "unable to start hosting"
            // log entry.
            HostName = this.GetType().Name;
        }

        ~SyncReportLocalHost()
        {
            Dispose(false);
        }

    }
}
