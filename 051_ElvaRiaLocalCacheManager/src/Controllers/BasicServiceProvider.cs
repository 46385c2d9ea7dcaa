/*
 * Builds one application-wide service container on first initialization and exposes it, with a
 * root window reference, through static members. InitializeServices resolves the library data,
 * database and local cache paths. It then registers data access, the web player client and the
 * video download manager, then commands, model controllers and view model controllers, each built
 * with the container as it stands at that point. Services stays null until every registration has
 * finished, and StopAllServices disposes the download manager held by that container.
 */
using System;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;
using ElvaRia.LocalCache.Manager.DataAccess;
using ElvaRia.LocalCache.Manager.ModelControllers;
using ElvaRia.LocalCache.Manager.Interfaces;
using ElvaRia.LocalCache.Manager.ViewModelControllers;
using ElvaRiaPackageUtil;
using MahApps.Metro.Controls;
using ElvaRia.Library.Api.Client;

namespace ElvaRia.LocalCache.Manager.Controllers
{
    public static class BasicServiceProvider
    {
        static ServiceContainer _basicServices;
        static MetroWindow _rootWindow;

        public static IServiceProvider Services { get { return _basicServices; } }
        public static MetroWindow RootWindow
        {
            get { return _rootWindow; }
            set
            {
                if (_rootWindow != value)
                {
                    _rootWindow = value;
                }
            }
        }

        public static void InitializeServices(IServiceProvider parentProvider)
        {
            if (_basicServices != null)
            {
                // A second call does nothing, and its parentProvider is ignored; the first
                // container is kept.
                return;
            }

            // Each object below receives this same container in its constructor. Anything it looks
            // up while being built must therefore be registered earlier in this sequence.
            var services = new ServiceContainer(parentProvider);
            //Initialize Controllers
            InitializeControllers(services);
            // Initialize Commands
            InitializeCommands(services);
            // Initialize Model Controllers
            InitializeModelControllers(services);
            // Initialize View Model Controllers
            InitializeViewModelControllers(services);

            // Assigned last, so an exception during registration leaves Services null and a later
            // call builds a fresh container.
            _basicServices = services;
        }

        public static void StopAllServices()
        {
            // Stop Download Manager service
            if (_basicServices != null)
            {
                // Does nothing before initialization. The container is not cleared here, so a
                // later InitializeServices call returns early and does not rebuild it.
                _basicServices.GetService<VideoDownloadManager>().Dispose();
            }
        }

        static void InitializeControllers(ServiceContainer services)
        {
            String binaryDirPath = null, databaseFilePath = null, serverLocalCachePath = null;
            // Get local cache path
            using (CvNetEx helper = new CvNetEx())
            {
                binaryDirPath = helper.GetLibraryServerDataPath();
                databaseFilePath = helper.GetLibraryServerDatabasePath();
                serverLocalCachePath = helper.GetLibraryServerLocalCachePath();
                // When the helper gives a null or empty cache path, the binary data directory is
                // used instead, so the reader and the download manager then share one folder.
                if (String.IsNullOrEmpty(serverLocalCachePath))
                {
                    serverLocalCachePath = binaryDirPath;
                }
            }

            // Initialize DataReader
            var dataReader = new CvdbDataReader(services)
            {
                BinaryDirPath = binaryDirPath,
                DatabaseFilePath = databaseFilePath,
                LocalCacheDirPath = serverLocalCachePath
            };
            // Start to load library data
            dataReader.LoadLibraryData();
            // Library data is loaded synchronously before registration, because LoadLibraryData
            // forces the reader's lazy data source; the three paths must already be set above.
            // Callers must ask for ICvdbDataReader, the interface key, not the concrete class.
            services.AddService(typeof(ICvdbDataReader), dataReader);

            // Initialize LibraryDataManager
            var ldm = new LibraryDataManager(services);
            services.AddService(typeof(ILibraryDataManager), ldm);

            // Initialize Webplayer API Client
            var wpaClient = WebplayerApiServiceClientFactory.CreateServiceClient(services);
            services.AddService(typeof(IWebplayerApiClient), wpaClient);

            // Initialize Video Download Manager
            var downloadService = new VideoDownloadManager(services)
            {
                BinaryDataDirPath = binaryDirPath,
                LocalCacheDataDirPath = serverLocalCachePath,
                MaximumConcurrentJobs = Properties.Settings.Default.MaximumDownloader
            };
            // ServiceContainer.AddService throws if a type key is already registered, so each type
            // in this class is added exactly once.
            services.AddService(typeof(VideoDownloadManager), downloadService);
        }
        static void InitializeCommands(ServiceContainer services)
        {

            // Commands are created after the data services and the download manager, so they see
            // those entries in the container they receive.
            var downloadCommand = new Commands.DownloadCommand(services);
            services.AddService(typeof(Commands.DownloadCommand), downloadCommand);

            var downloadCancelCommand = new Commands.CancelDownloadCommand(services);
            services.AddService(typeof(Commands.CancelDownloadCommand), downloadCancelCommand);
        }

        static void InitializeModelControllers(ServiceContainer services)
        {
            // Initialize category controller
            var categoryListController = new LibraryCategoryController(services);
            services.AddService(typeof(LibraryCategoryController), categoryListController);

            // Initialize video controller
            var categoryController = new LibraryVideoController(services);
            services.AddService(typeof(LibraryVideoController), categoryController);

            // Initialize Video Chapter controller
            var videoChapterController = new LibraryChapterController(services);
            services.AddService(typeof(LibraryChapterController), videoChapterController);

        }

        static void InitializeViewModelControllers(ServiceContainer services)
        {
            // Initialize Message Helper
            var messageHelper = new MessageViewModelDisplayer(services);
            services.AddService(typeof(MessageViewModelDisplayer), messageHelper);

            // Initialize Main View View Model controller
            var uploadFilesViewModelController = new MainViewViewModelController(services);
            services.AddService(typeof(MainViewViewModelController), uploadFilesViewModelController);

            var videoListViewModelContoller = new LibraryContentViewModelController(services);
            services.AddService(typeof(LibraryContentViewModelController), videoListViewModelContoller);

            var categoryNodeViewModelController = new LibraryCategoryNodeViewModelController(services);
            services.AddService(typeof(LibraryCategoryNodeViewModelController), categoryNodeViewModelController);

            var videoNodeViewModelController = new LibraryVideoNodeViewModelController(services);
            services.AddService(typeof(LibraryVideoNodeViewModelController), videoNodeViewModelController);

            var nodeDisplayController = new LibraryTreeNodeDisplayController(services);
            // Keyed by its interface, unlike the other view model controllers here, which are
            // looked up by concrete type.
            services.AddService(typeof(ILibraryTreeNodeDisplayController), nodeDisplayController);
        }

    }
}
