using System;
using System.ServiceProcess;
using ServiceController = ServiceControl.ServiceController;

namespace ElvaRia.Wizard.Library
{
    /// <summary>
    /// Starts and stops a Windows service and waits until it stands in the new state
    /// (through stubs/ServiceControl, the service-control stand-in).
    /// </summary>
    public static class WindowsServiceHelper
    {
        static readonly TimeSpan Timeout = TimeSpan.FromSeconds(60);

        public static void StartService(string name, IServiceProvider services)
        {
            services.GetService<IStatusBarService>().SafeSetStatus("Starting {0}.", name);
            using (var controller = new ServiceController(name))
            {
                if (controller.Status == ServiceControllerStatus.Stopped)
                    controller.Start();
                controller.WaitForStatus(ServiceControllerStatus.Running, Timeout);
            }
            services.GetService<ILogger>().SafeLogMessage("Service", "{0} started.", name);
        }

        public static void StopService(string name, IServiceProvider services)
        {
            services.GetService<IStatusBarService>().SafeSetStatus("Stopping {0}.", name);
            using (var controller = new ServiceController(name))
            {
                if (controller.Status != ServiceControllerStatus.Stopped)
                    controller.Stop();
                controller.WaitForStatus(ServiceControllerStatus.Stopped, Timeout);
            }
            services.GetService<ILogger>().SafeLogMessage("Service", "{0} stopped.", name);
        }
    }
}
