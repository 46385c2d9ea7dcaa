using System;
using System.ServiceModel;

using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Accelerate.Services.Extensions;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Services
{
    /// <summary>
    /// Hands conversion tasks to registered clients through the manager of
    /// LibrarySyncFileConversionDistributionServiceProvider, which is set up on first use over the
    /// server's services. A single shared instance with concurrent calls, as the other services.
    /// </summary>
    [ServiceBehavior(
         InstanceContextMode = InstanceContextMode.Single,
         ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class LocalSyncFileConversionDistributionService :
        IFileDistributionService
    {
        private static IServiceProvider GetServices()
        {
            LibrarySyncFileConversionDistributionServiceProvider.InitializeServices(ServerServiceProvider.Services);
            return LibrarySyncFileConversionDistributionServiceProvider.Services;
        }

        /// <summary>
        /// Opens the session and sets the distribution services up.
        /// </summary>
        void IFileDistributionService.Connect()
        {
            GetServices();
        }

        /// <summary>
        /// Guid.Empty means registration failed.
        /// </summary>
        Guid IFileDistributionService.RegisterClient(Guid clientId)
        {
            var serviceProvider = GetServices();
            try
            {
                var manager = serviceProvider.GetService<IFileDistributionServiceManager>();
                return manager.RegisterClient(clientId);
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, "Error occurred while registering client with LocalSyncFileConversionDistributionService",
                    "{5B0E7C61-3F2A-4D7E-9C1B-2E8A4F6D0A11}");
                return Guid.Empty;
            }
        }

        void IFileDistributionService.UnregisterClient(Guid clientId)
        {
            var serviceProvider = GetServices();
            try
            {
                var manager = serviceProvider.GetService<IFileDistributionServiceManager>();
                manager.UnregisterClient(clientId);
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, "Error occurred while unregistering client with LocalSyncFileConversionDistributionService",
                    "{9D4A2B83-61C5-4F0E-A7D2-3C5B8E1F7A22}");
            }
        }

        LibraryOnlineFileInfo IFileDistributionService.GetNextFile(Guid clientId)
        {
            var serviceProvider = GetServices();
            try
            {
                var manager = serviceProvider.GetService<IFileDistributionServiceManager>();
                return manager.GetNextFile(clientId);
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null, "{E1C7F5A4-8B2D-4A9E-B0F3-4D6C9A2E8B33}");
                throw new FaultException(ex.Message);
            }
        }

        /// <summary>
        /// Null on error.
        /// </summary>
        RemoteFileSearchProgress IFileDistributionService.GetFileSearchProgress(Guid clientId)
        {
            var serviceProvider = GetServices();
            try
            {
                var manager = serviceProvider.GetService<IFileDistributionServiceManager>();
                var progress = manager.GetFileSearchProgress(clientId);
                return progress == null ? null : progress.ConvertToRemoteFileSearchProgress();
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null, "{2F8B6D95-C3E1-4B7A-8D04-5E7A1B3C9F44}");
                return null;
            }
        }
    }
}
