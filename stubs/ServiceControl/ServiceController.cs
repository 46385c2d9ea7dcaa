// Stand-in for System.ServiceProcess.ServiceController and the Windows service control manager,
// which Mono does not implement (its ServiceController throws NotImplementedException).
// A service is installed when HKLM\SYSTEM\CurrentControlSet\Services\<name> exists in the
// registry (Mono's emulated one here); the stand-in keeps the service's state there in the value
// "Status", so every program on the machine sees the same state. Starting a service runs nothing:
// it only marks the service running.
using System;
using System.ServiceProcess;
using System.Threading;
using Microsoft.Win32;

namespace ServiceControl
{
    public class ServiceController : IDisposable
    {
        private const string SERVICES_KEY = @"SYSTEM\CurrentControlSet\Services";
        private const string STATUS_VALUE = "Status";

        public ServiceController(string name)
        {
            if (String.IsNullOrEmpty(name))
                throw new ArgumentException("The service name is empty.", "name");
            ServiceName = name;
        }

        public string ServiceName { get; private set; }

        /// <summary>The state of the service; InvalidOperationException when it is not installed.</summary>
        public ServiceControllerStatus Status
        {
            get
            {
                using (RegistryKey key = OpenServiceKey(false))
                    return (ServiceControllerStatus)Convert.ToInt32(key.GetValue(STATUS_VALUE, (int)ServiceControllerStatus.Stopped));
            }
        }

        /// <summary>As Windows: InvalidOperationException when the service is already running.</summary>
        public void Start()
        {
            if (Status != ServiceControllerStatus.Stopped)
                throw new InvalidOperationException(String.Format("Cannot start service {0} on computer '.'. An instance of the service is already running.", ServiceName));
            SetStatus(ServiceControllerStatus.Running);
        }

        /// <summary>As Windows: InvalidOperationException when the service is not running.</summary>
        public void Stop()
        {
            if (Status == ServiceControllerStatus.Stopped)
                throw new InvalidOperationException(String.Format("Cannot stop {0} service on computer '.'. The service has not been started.", ServiceName));
            SetStatus(ServiceControllerStatus.Stopped);
        }

        /// <summary>Status is always read afresh, so there is nothing to refresh.</summary>
        public void Refresh()
        {
        }

        /// <summary>Waits until the service stands in status; System.ServiceProcess.TimeoutException after timeout.</summary>
        public void WaitForStatus(ServiceControllerStatus status, TimeSpan timeout)
        {
            DateTime end = DateTime.UtcNow + timeout;
            while (Status != status)
            {
                if (DateTime.UtcNow >= end)
                    throw new System.ServiceProcess.TimeoutException(String.Format("Time out has expired and the operation has not been completed ({0} did not reach {1}).", ServiceName, status));
                Thread.Sleep(100);
            }
        }

        public void Dispose()
        {
        }

        /// <summary>Installs a stopped service, as "sc create" would (tests and README seed services with it).</summary>
        public static void Install(string name)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(SERVICES_KEY + "\\" + name))
                key.SetValue(STATUS_VALUE, (int)ServiceControllerStatus.Stopped);
        }

        /// <summary>Removes a service, as "sc delete" would.</summary>
        public static void Delete(string name)
        {
            Registry.LocalMachine.DeleteSubKeyTree(SERVICES_KEY + "\\" + name, false);
        }

        private void SetStatus(ServiceControllerStatus status)
        {
            using (RegistryKey key = OpenServiceKey(true))
                key.SetValue(STATUS_VALUE, (int)status);
        }

        private RegistryKey OpenServiceKey(bool writable)
        {
            RegistryKey key = Registry.LocalMachine.OpenSubKey(SERVICES_KEY + "\\" + ServiceName, writable);
            if (key == null)
                throw new InvalidOperationException(String.Format("Service {0} was not found on computer '.'.", ServiceName));
            return key;
        }
    }
}
