/*
 * Holds only the single-instance mutex for its HostId. CreateAndStartHost opens nothing, so host
 * stays null and stopping just releases the mutex.
 */
using System;
using System.ServiceModel;
using ElvaRia.Upload.Accelerate.Services;

namespace ElvaRia.Upload.Accelerate.HostLogic.Controllers
{
    internal class ServiceHostApplication : SingletonLocalHost
    {
        protected override void CreateAndStartHost()
        {
        }

        public ServiceHostApplication(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            HostName = this.GetType().Name;
        }

        ~ServiceHostApplication()
        {
            Dispose(false);
        }


    }
}
