/*
 * Builds the nested ServiceContainers the host runs on. CreateBasicServices makes the root
 * container and loads the library content into its data source. Each per-product method reads the
 * library data path and settings. It then builds a child container with that product's content,
 * record, excluded-record, transaction and download managers. CreateGeneralServices builds a child
 * that works across the shared dictionary of product containers. Every child is created with its
 * parent provider, so a lookup that misses locally continues up the chain.
 */
using ElvaRia.Data.Local;
using ElvaRia.Exchange.Components;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.DownloadService.Host.Controllers;
using ElvaRia.MediaStore.Components;
using ElvaRia.Workspace.Components;
using ElvaRiaPackageUtil;
using System;
using System.Collections.Concurrent;
using System.ComponentModel.Design;
using System.Net;
using System.Runtime.InteropServices;

namespace ElvaRia.Library.DownloadService.Host
{
    public static class HostServiceProvider
    {
        public static string CountryCode { get; set; }
        /// <summary>
        /// Each per-product method reads this value when it creates its transaction manager, so it
        /// must be set before them. As a static property, it is shared by the whole process.
        /// </summary>
        public static Guid CustomerGuid { get; set; }

        /// <summary>
        /// Returns the root container. Services are registered in a fixed order because each
        /// factory receives the container as built so far. The writer and resource manager are
        /// therefore already registered when the API clients and notification manager are created.
        /// </summary>
        public static IServiceProvider CreateBasicServices(IServiceProvider parentProvider)
        {
            var services = new ServiceContainer(parentProvider);
            //Retrieve library common settings by using ElvaRiaPackageUtil.CvNetEx
            string localDataFilePath = null;
            string databaseFilePath = null;
            string localCachePath = null;
            IWebProxy currentProxy = null;

            using (var helper = new ElvaRiaPackageUtil.CvNetEx())
            {
                localDataFilePath = helper.GetLibraryServerDataPath();
                databaseFilePath = helper.GetLibraryServerDatabasePath();
                localCachePath = helper.GetLibraryServerLocalCachePath();
                // When the cache path is blank, the data path is used as the cache directory too.
                if (string.IsNullOrWhiteSpace(localCachePath))
                    localCachePath = localDataFilePath;
                currentProxy = helper.GetCurrentProxy();
            }

            #region Services (files,proxy)
            var secutiryService = new ElvaRiaPackageUtil.CvCrypto();
            // ServiceContainer.AddService throws ArgumentException for a type that is already
            // registered, so each type is added once per container.
            services.AddService(typeof(ElvaRiaPackageUtil.CvCrypto), secutiryService);

            var calculationService = new ElvaRiaPackageUtil.CvCalculator();
            services.AddService(typeof(ElvaRiaPackageUtil.CvCalculator), calculationService);

            //apply the proxy
            WebRequest.DefaultWebProxy = currentProxy;
            // The proxy also becomes the process-wide WebRequest default. AddService rejects a
            // null instance, so this step needs GetCurrentProxy to return a proxy.
            services.AddService(typeof(System.Net.IWebProxy), currentProxy);
            #endregion Services (files,proxy)

            #region Log
            var logWriter = new LogWriter();
            services.AddService(typeof(IWriter), logWriter);
            #endregion

            #region Resource Manager
            // The resource manager is created after the crypto, calculator, proxy and writer
            // entries are in the container it receives.
            var resourceManager = ResourceManagerFactory.CreateLocalResourceManager(services);
            services.AddService(typeof(IResourceManager), resourceManager);
            #endregion

            #region Notification Manager
            // The three API clients are created after the proxy and writer are registered.
            var publisherWebService = ElvaRia.Library.Api.Client.OnlineCommonServiceClientFactory.CreateServiceClient(services);
            services.AddService(typeof(IOnlineCommonService), publisherWebService);

            var webplayerApiClient = ElvaRia.Library.Api.Client.WebplayerApiServiceClientFactory.CreateServiceClient(services);
            services.AddService(typeof(IWebplayerApiClient), webplayerApiClient);

            var thumbApiClient = ElvaRia.Library.Api.Client.ThumbApiServiceClientFactory.CreateServiceClient(services);
            services.AddService(typeof(IThumbApiClient), thumbApiClient);

            // The notification manager is created after all three API clients are registered.
            var onlineNotificationManager = OnlineNotificationManagerFactory.CreateOnlineNotificationManager(services);
            services.AddService(typeof(OnlineNotificationManager), onlineNotificationManager);
            #endregion

            //Setup Direct Library Data Source
            var libraryDataSource = new DirectLibraryDataSource(services)
            {
                BinaryDirPath = localDataFilePath,
                DatabaseFilePath = databaseFilePath,
                LocalCacheDirPath = localCachePath
            };
            // The data source is registered before its content is loaded.
            services.AddService(typeof(DirectLibraryDataSource), libraryDataSource);

            // Loads synchronously, so this method blocks until all library content is read. Its
            // exceptions propagate to the caller.
            // Mono has no OLE DB (NotImplementedException): the library tables are loaded on Windows only.
            if (Environment.OSVersion.Platform == PlatformID.Win32NT) libraryDataSource.LoadAllLibraryContent();
            // On Windows, this returns only after loading finishes. On other platforms the data
            // source is registered but its tables are not loaded.
            return services;
        }



        /// <summary>
        /// Create and initialize all managers for Collection/MediaStore service
        /// </summary>
        /// <param name="parentProvider"></param>
        /// <returns></returns>
        public static IServiceProvider CreateMediaStoreServices(IServiceProvider parentProvider)
        {
            string binaryDirPath = null;
            // The setting is multiplied by 1000, so a value of 30 gives 30000, which becomes the
            // transaction manager's CheckInterval.
            var checkInterval = Properties.Settings.Default.TransactionCheckingInterval * 1000;
            var maxProcessingItems = Properties.Settings.Default.MaxProcessingItems;
            var maxWaitingItems = Properties.Settings.Default.MaxWaitingItems;

            //Preparation - MediaStoreContent Manager from MediaStoreLibrary
            using (var helper = new ElvaRiaPackageUtil.CvNetEx())
            {
                // This one data path is passed to every manager in this container.
                binaryDirPath = helper.GetLibraryServerDataPath();
            }


            // Services not registered in this child, such as the log writer, resolve from the
            // parent.
            var localProvider = new ServiceContainer(parentProvider);


            #region Preparation - Manager
            //Add MediaStoreContent manager
            var media_store_manager = MediaStoreAssetManagerFactory.CreateManager(localProvider, binaryDirPath);
            localProvider.AddService(typeof(IMediaStoreAssetManager), media_store_manager);

            var media_share_manager = MediaStoreSharedManagerFactory.CreateManager(localProvider, binaryDirPath);
            localProvider.AddService(typeof(IMediaStoreSharedManager), media_share_manager);
            #endregion

            #region Preparation - RecordManager
            //Add RecordManager to manage the push-to records
            var recordManager = HostRecordManagerFactory.CreateMediaStoreRecordManager(localProvider, binaryDirPath);
            localProvider.AddService(typeof(IRecordManager), recordManager);

            var exclude_item_manager = ExcludedRecordManagerFactory.CreateMediaStoreExcludedRecordManager(localProvider, binaryDirPath);
            localProvider.AddService(typeof(IExcludedRecordManager), exclude_item_manager);

            // If InitializeData throws, the exception leaves this method and no container is
            // returned. The caller then adds nothing for this product.
            var fetchingManager = TransactionManagerFactory.CreateMediaStoreTransactionManager(localProvider, CustomerGuid, checkInterval);
            fetchingManager.InitializeData();
            localProvider.AddService(typeof(ITransactionManager), fetchingManager);
            #endregion

            #region Preparation - DownloadManager
            //Add DownloadManager to manage the media files downloading
            var download_manager = HostDownloadManagerFactory.CreateMediaStoreDownloadManager(localProvider, binaryDirPath, maxProcessingItems, maxWaitingItems);
            localProvider.AddService(typeof(IDownloadManager), download_manager);
            #endregion

            return localProvider;
        }

        /// <summary>
        /// Create and initialize all managers for Exchange service
        /// </summary>
        /// <param name="parentProvider"></param>
        /// <returns></returns>
        public static IServiceProvider CreateExchangeServices(IServiceProvider parentProvider)
        {
            string binaryDirPath = null;
            // Same sequence and settings as CreateMediaStoreServices, with a single content
            // manager.
            var checkInterval = Properties.Settings.Default.TransactionCheckingInterval * 1000;
            var maxProcessingItems = Properties.Settings.Default.MaxProcessingItems;
            var maxWaitingItems = Properties.Settings.Default.MaxWaitingItems;

            using (var helper = new ElvaRiaPackageUtil.CvNetEx())
            {
                binaryDirPath = helper.GetLibraryServerDataPath();
            }


            var localProvider = new ServiceContainer(parentProvider);


            #region Preparation - Manager
            var exchangeContentManager = ExchangeContentManagerFactory.CreateLocalManager(localProvider, binaryDirPath);
            localProvider.AddService(typeof(IExchangeContentManager), exchangeContentManager);
            #endregion

            #region Preparation - RecordManager
            //Add RecordManager to manage the push-to records
            var recordManager = HostRecordManagerFactory.CreateExchangeRecordManager(localProvider, binaryDirPath);
            localProvider.AddService(typeof(IRecordManager), recordManager);

            var exclude_item_manager = ExcludedRecordManagerFactory.CreateExchangeExcludedRecordManager(localProvider, binaryDirPath);
            localProvider.AddService(typeof(IExcludedRecordManager), exclude_item_manager);

            // InitializeData runs before registration, as in the MediaStore method.
            var fetchingManager = TransactionManagerFactory.CreateExchangeTransactionManager(localProvider, CustomerGuid, checkInterval);
            fetchingManager.InitializeData();
            localProvider.AddService(typeof(ITransactionManager), fetchingManager);
            #endregion

            #region Preparation - DownloadManager
            //Add DownloadManager to manage the media files downloading
            var download_manager = HostDownloadManagerFactory.CreateExchangeDownloadManager(localProvider, binaryDirPath, maxProcessingItems, maxWaitingItems);
            localProvider.AddService(typeof(IDownloadManager), download_manager);
            #endregion

            return localProvider;
        }

        /// <summary>
        /// Create and initialize all managers for Workspace service
        /// </summary>
        /// <param name="parentProvider"></param>
        /// <returns></returns>
        public static IServiceProvider CreateWorkspaceServices(IServiceProvider parentProvider)
        {
            string binaryDirPath = null;
            // Same sequence and settings as CreateExchangeServices, with the workspace content
            // manager.
            var checkInterval = Properties.Settings.Default.TransactionCheckingInterval * 1000;
            var maxProcessingItems = Properties.Settings.Default.MaxProcessingItems;
            var maxWaitingItems = Properties.Settings.Default.MaxWaitingItems;

            using (var helper = new ElvaRiaPackageUtil.CvNetEx())
            {
                binaryDirPath = helper.GetLibraryServerDataPath();
            }

            var localProvider = new ServiceContainer(parentProvider);


            #region Preparation - Manager
            var workspaceContentManager = WorkspaceContentManagerFactory.CreateLocalManager(localProvider, binaryDirPath);
            localProvider.AddService(typeof(IWorkspaceContentManager), workspaceContentManager);
            #endregion

            #region Preparation - RecordManager
            //Add RecordManager to manage the push-to records
            var recordManager = HostRecordManagerFactory.CreateWorkspaceRecordManager(localProvider, binaryDirPath);
            localProvider.AddService(typeof(IRecordManager), recordManager);

            var exclude_item_manager = ExcludedRecordManagerFactory.CreateWorkspaceExcludedRecordManager(localProvider, binaryDirPath);
            localProvider.AddService(typeof(IExcludedRecordManager), exclude_item_manager);

            var fetchingManager = TransactionManagerFactory.CreateWorkspaceTransactionManager(localProvider, CustomerGuid, checkInterval);
            fetchingManager.InitializeData();
            localProvider.AddService(typeof(ITransactionManager), fetchingManager);
            #endregion

            #region Preparation - DownloadManager
            //Add DownloadManager to manage the media files downloading
            var download_manager = HostDownloadManagerFactory.CreateWorkspaceDownloadManager(localProvider, binaryDirPath, maxProcessingItems, maxWaitingItems);
            localProvider.AddService(typeof(IDownloadManager), download_manager);
            #endregion

            return localProvider;
        }

        /// <summary>
        /// Create and initialize all managers for general service
        /// </summary>
        /// <param name="parentProvider"></param>
        /// <returns></returns>
        public static IServiceProvider CreateGeneralServices(IServiceProvider parentProvider, ConcurrentDictionary<ProductTypes, IServiceProvider> providers)
        {
            // This container has no content or transaction manager. Its three managers hold the
            // live dictionary, so they see product containers added after this call.
            var localProvider = new ServiceContainer(parentProvider);
            //Add RecordManager to manage the push-to records
            var recordManager = HostRecordManagerFactory.CreateGeneralRecordManager(localProvider, providers);
            localProvider.AddService(typeof(IRecordManager), recordManager);

            //Add DownloadManager to manage the media files downloading
            var downloadManager = HostDownloadManagerFactory.CreateGeneralDownloadManager(localProvider, providers);
            localProvider.AddService(typeof(IDownloadManager), downloadManager);

            var exclude_item_manager = ExcludedRecordManagerFactory.CreateGeneralExcludedRecordManager(localProvider, providers);
            localProvider.AddService(typeof(IExcludedRecordManager), exclude_item_manager);

            return localProvider;
        }
    }
}
