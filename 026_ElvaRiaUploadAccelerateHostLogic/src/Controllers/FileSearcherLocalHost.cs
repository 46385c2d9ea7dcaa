/*
 * Hosts LocalLibraryAcceleratorService at the address ServiceAddresses.Get builds from ServerUri
 * and "AcceleratorService/". The base class calls CreateAndStartHost only after this instance has
 * won the mutex named by HostId.
 */
using System;
using System.ServiceModel;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Accelerate.Services;

namespace ElvaRia.Upload.Accelerate.HostLogic.Controllers
{
    internal class FileSearcherLocalHost : SingletonLocalHost
    {
        protected override void CreateAndStartHost()
        {
            Uri serviceServerUri = ServiceAddresses.Get(ServerUri, "AcceleratorService/");

            // ServerUri must already be set by the owner, since it is read here rather than in the
            // constructor.
            host = new ServiceHost(typeof(LocalLibraryAcceleratorService), serviceServerUri);

            host.Open();
        }

        public FileSearcherLocalHost(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            HostName = this.GetType().Name;
        }

        ~FileSearcherLocalHost()
        {
            Dispose(false);
        }

    }
}
