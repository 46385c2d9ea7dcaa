using System;
using System.ComponentModel.Design;
using System.Net;
using ElvaRia.Data.Local;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.Components.Host.Controllers;
using ElvaRia.Library.Components.Host.Controllers.LibraryBinaryDeletion;
using ElvaRia.Library.Components.Host.Controllers.HttpWebRequests;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Net;

namespace ElvaRia.Library.Components.Host
{
	/// <summary>
	/// Static factory for creating service providers for usage in local host.
	/// </summary>
	public static class HostServiceProvider
	{
		#region Public Static Methods
		public static IServiceProvider CreateBasicServices(IServiceProvider parentProvider)
		{
			// Create container service.

			ServiceContainer container = new ServiceContainer(parentProvider);

			// Prepare fundamental parameters.

			string localBinaryDirPath = LibraryInfo.BinaryDirPath;
			string localDatabaseFilePath = LibraryInfo.DatabaseFilePath;

			// If the cache path cannot be read, any exception falls back to the binary directory,
			// so cached and stored files then share one folder.
			string localCacheDirPath = null;
			try
			{
				localCacheDirPath = LibraryInfo.LocalCacheDirPath;
			}
			catch
			{
				localCacheDirPath = localBinaryDirPath;
			}

            // This default address is a placeholder until SetLocalCacheServerAddress is called
            // with the real endpoint after the host starts.
            string localCacheServerAddress = HostInfoManager.GetDefaultLocalHostUrl();

			// Create displayer service.

			IDisplayerService multipleDisplayerService = DisplayerServiceFactory.CreateMultipleDisplayerService(
				container, 500);

			// The one instance is registered under both interfaces, so a request for a single
			// IDisplayer gets the fan-out service and every message reaches all added displayers.
			container.AddService(typeof(IDisplayerService), multipleDisplayerService);
			container.AddService(typeof(IDisplayer), multipleDisplayerService);

			// Console output is added first, then text output; each message goes to both.
			IDisplayer consoleDisplayer = new ConsoleDisplayer();
			multipleDisplayerService.Add(consoleDisplayer);

			IDisplayer textDisplayer = new TextDisplayer(container);
			multipleDisplayerService.Add(textDisplayer);

			// Create online link caching manager.

			IOnlineLinkManager onlineLinkCachingManager = new OnlineLinkCachingManager(container);
			// Services are added in dependency order; later services are built with this container
			// and can look up the ones registered before them.
			container.AddService(typeof(IOnlineLinkManager), onlineLinkCachingManager);

			// Create online api service.

            IOnlineService onlineService = OnlineServiceClientFactory.CreateServiceClient(container);
            container.AddService(typeof(IOnlineService), onlineService);  

			// Create online info manager.

            IOnlineInfoManager onlineInfoManager = OnlineInfoManagerFactory.CreateLocalManager(container);
            container.AddService(typeof(IOnlineInfoManager), onlineInfoManager);

            // Create new Online API Client
            
            IOnlineApiClient ApiClient = OnlineApiServiceClientFactory.CreateServiceClient(container);
            container.AddService(typeof(IOnlineApiClient), ApiClient);

            // Create new Webplayer API Client

            IWebplayerApiClient WebplayerClient = WebplayerApiServiceClientFactory.CreateServiceClient(container);
            container.AddService(typeof(IWebplayerApiClient), WebplayerClient);

			// Create scheduler.

			ILibraryScheduler scheduler = new LibraryTaskScheduler(container);
			container.AddService(typeof(ILibraryScheduler), scheduler);

			// Create library data reader service.

			LibraryDataReader localDataReader = new LibraryDataReader(container);
			// The reader needs only the database path; the writer below also needs the binary and
			// cache directories.
			localDataReader.DatabaseFilePath = localDatabaseFilePath;

			container.AddService(typeof(ILibraryDataReader), localDataReader);

			// Create library data writer service.

			LibraryDataWriter localDataWriter = new LibraryDataWriter(container);
			localDataWriter.BinaryDirPath = localBinaryDirPath;
			localDataWriter.DatabaseFilePath = localDatabaseFilePath;
			localDataWriter.LocalCacheDirPath = localCacheDirPath;

			container.AddService(typeof(ILibraryDataWriter), localDataWriter);

			// Create request socket service.

            HttpMainRequestSocketHandlerContainer requestSocketService = new HttpMainRequestSocketHandlerContainer(container);
			requestSocketService.BinaryDirPath = localBinaryDirPath;
			requestSocketService.LocalCacheDirPath = localCacheDirPath;

			container.AddService(typeof(IRequestSocketHandler), requestSocketService);

			// Create library content deleter service.
			// Note that the objects of this kind is concerned with deleting contents of its database.

			LibraryBinaryContentDeletionController libraryContentDeleter = new LibraryBinaryContentDeletionController(container);

			libraryContentDeleter.BinaryDirPath = localBinaryDirPath;
			libraryContentDeleter.DatabaseFilePath = localDatabaseFilePath;
			libraryContentDeleter.LocalCacheDirPath = localCacheDirPath;
			// Deletion is the only service here that is given the cache server address, and only
			// it is updated later by SetLocalCacheServerAddress.
			libraryContentDeleter.LocalCacheServerAddress = localCacheServerAddress;

			container.AddService(typeof(ILibraryContentDeleter), libraryContentDeleter);

            // Create library backup manager

            LibraryLocalBackupManager libraryLocalBackupManager = new LibraryLocalBackupManager(container);
            // Registered by interface only; callers cannot resolve the concrete backup manager
            // type.
            container.AddService(typeof(IBackupManager), libraryLocalBackupManager);

			return container;
		}

		/// <summary>
		/// This methods updates the address of the local cache server 
		/// and relays that information to the current deleter service.
		/// It is advised to call this method after the host service is started.
		/// </summary>
		public static void SetLocalCacheServerAddress(IPAddress address, int port, IServiceProvider services)
		{
			// Update deleter service.

			string localCacheServerAddress = HostInfoManager.GetHostUrl(address.ToString(), port);

			// Only the concrete deletion controller is updated; any other ILibraryContentDeleter
			// implementation is left unchanged without an error.
			ILibraryContentDeleter deleter = services.GetService<ILibraryContentDeleter>();
			LibraryBinaryContentDeletionController localDeleter = deleter as LibraryBinaryContentDeletionController;

			if (localDeleter != null)
			{
				localDeleter.LocalCacheServerAddress = localCacheServerAddress;
			}
		}
		#endregion
	}
}
