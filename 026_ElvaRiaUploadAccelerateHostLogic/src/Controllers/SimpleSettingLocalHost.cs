/*
 * Hosts LocalLibraryAcceleratorSettingService at the address ServiceAddresses.Get builds from
 * ServerUri and "AcceleratorSettingService/". Opening and closing follow SingletonLocalHost's
 * mutex-guarded start and stop.
 */
using System;
using System.ServiceModel;
using ElvaRia.Upload.Accelerate.Services;

namespace ElvaRia.Upload.Accelerate.HostLogic.Controllers
{
    internal class SimpleSettingLocalHost: SingletonLocalHost
    {
        protected override void CreateAndStartHost()
        {
            Uri serviceServerUri = ServiceAddresses.Get(ServerUri, "AcceleratorSettingService/");

            host = new ServiceHost(typeof(LocalLibraryAcceleratorSettingService), serviceServerUri);

            host.Open();
        }

        public SimpleSettingLocalHost(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            // Gives failure logs a readable name, so it needs no separate setup by the caller.
            HostName = this.GetType().Name;
        }

        ~SimpleSettingLocalHost()
        {
            Dispose(false);
        }


    }
}
