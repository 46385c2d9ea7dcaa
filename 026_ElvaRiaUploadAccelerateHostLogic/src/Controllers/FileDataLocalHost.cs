/*
 * Hosts LocalFileDataService at the address ServiceAddresses.Get builds from ServerUri and
 * "LibraryFileDataService/". SingletonLocalHost decides through its named mutex whether this
 * process may open it, and closes it on stop or dispose.
 */
using System;
using System.ServiceModel;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Accelerate.Services;

namespace ElvaRia.Upload.Accelerate.HostLogic.Controllers
{
    internal class FileDataLocalHost : SingletonLocalHost
    {
        protected override void CreateAndStartHost()
        {
            Uri serviceServerUri = ServiceAddresses.Get(ServerUri, "LibraryFileDataService/");

            host = new ServiceHost(typeof(LocalFileDataService), serviceServerUri);

            host.Open();
        }

        public FileDataLocalHost(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            // The runtime type name is what appears in the base class's "unable to start hosting"
            // log entry.
            HostName = this.GetType().Name;
        }

        ~FileDataLocalHost()
        {
            Dispose(false);
        }

    }
}
