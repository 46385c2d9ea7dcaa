/*
 * Exposes INotificationManager's client registration over WCF. The manager is resolved from
 * ServerServiceProvider.Services on every call, and failures are logged with a descriptive message
 * instead of being thrown back to the client.
 */
using System;
using System.ServiceModel;

using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Services
{
    [ServiceBehavior(
         InstanceContextMode = InstanceContextMode.Single,
         ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class LocalLibrarySyncDataNotificationService :
        INotificationService
    {
        #region Public Methods

        Guid INotificationService.RegisterClient(Guid id)
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var manager =
                    serviceProvider.GetService<INotificationManager>();

                // The ID sent back is the value the manager returns, not the id passed in.
                Guid remoteManagerId = manager.RegisterClient(id);

                return remoteManagerId;
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex,
                    "Error occurred while registering " +
                    "client with LocalLibrarySyncDataNotificationService",
                    "{7982F773-1481-4C88-BCF6-DF818580CF03}");
                // On failure the client receives Guid.Empty rather than a fault.
                return Guid.Empty;
            }
        }

        void INotificationService.UnregisterClient(Guid id)
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var manager =
                    serviceProvider.GetService<INotificationManager>();

                manager.UnregisterClient(id);
            }
            catch (Exception ex)
            {
                // Unregistering never faults. Errors are logged and the call returns normally.
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex,
                    "Error occurred while unregistering " +
                    "client with LocalLibrarySyncDataNotificationService",
                    "{FDEFEF39-0A38-4204-988D-141C1D3F2485}");
            }
        }

        #endregion
    }
}
