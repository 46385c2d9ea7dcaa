/*
 * Builds, once per process, the service container that the deletion forms resolve everything from,
 * and tries to host a loopback TCP server that answers requests for it. InitializeServices first
 * tries to start and register the TCP server. It then creates a ServiceContainer chained to the
 * caller's provider and fills it in four stages: data controllers, commands, model controllers and
 * view-model controllers, each built with that same container. The TCP start must come first
 * because the address handed to the remover depends on whether it succeeded. The finished
 * container is published last, and accepted TCP requests are dispatched only after that.
 */
using System;
using System.Net;
using System.ComponentModel.Design;
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Host.Controllers;
using ElvaRia.Library.Components.Host;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Commands;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ModelControllers;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Controllers
{
    public static class BasicServiceProvider
    {
        /// <summary>
        /// Static field initializers run before this body, so serviceGuid ends up as a freshly
        /// generated Guid and ServiceGuid differs on each run of the process instead of staying
        /// Guid.Empty.
        /// </summary>
        static BasicServiceProvider()
        {
            serviceGuid = Guid.NewGuid();
            localServiceCreated = false;
        }

        private static Guid serviceGuid = Guid.Empty;
        private static ServiceContainer basicServices = null;

        private static IServiceProvider localTcpServerServiceProvider = null;
        /// <summary>
        /// Set together by InitializeLocalTcpServerService; localServiceAddress and
        /// localServicePort are read only when this flag is true.
        /// </summary>
        private static bool localServiceCreated = false; 
        private static IPAddress localServiceAddress = null;
        private static int localServicePort = 0; 

        public static Guid ServiceGuid
        {
            get { return serviceGuid; }
        }
        /// <summary>
        /// Null until InitializeServices has completed, so callers reading it earlier get null.
        /// </summary>
        public static IServiceProvider Services
        {
            get { return basicServices; }
        }

        /// <summary>
        /// Only the first call builds anything; later calls return at once and their parentProvider
        /// is ignored, even if it differs from the first one.
        /// </summary>
        public static void InitializeServices(IServiceProvider parentProvider)
        {
            if (basicServices != null)
                return;

            // Any exception from starting or registering the TCP server is dropped so
            // initialization always continues. In that case localServiceCreated stays false and
            // GetLocalServerAddress takes its fallback path.
            try 
            {
                InitializeLocalTcpServerService(parentProvider); 
            }
            catch { }

            // Lookups this container cannot answer are passed on to parentProvider.
            ServiceContainer services = new ServiceContainer(parentProvider);

            // The stages run in this order so that the objects of each stage are already in the
            // container when the objects of later stages are constructed.
            InitializeControllers(services);
            InitializeCommands(services);
            InitializeModelControllers(services);
            InitializeViewModelControllers(services);

            // Assigned only after every registration, so Services and tcpServer_RequestAccepted
            // never see a half-filled container.
            basicServices = services;                        
        }

        /// <summary>
        /// Returns the URL that HostInfoManager.GetHostUrl builds from an IP and a port. While the
        /// local TCP server runs, these are the loopback address and the port it bound. Otherwise
        /// CvNetEx supplies the IP: its local server IP when IsLocalLibraryServer is true, else its
        /// remote server IP. The port is then the fixed 9053.
        /// </summary>
        private static string GetLocalServerAddress()
        {
            string localServerIp = null;
            int localServerPort = 0;
            if (localServiceCreated)
            {
                localServerIp = localServiceAddress.ToString();
                localServerPort = localServicePort;
            }
            else
            {
                using (ElvaRiaPackageUtil.CvNetEx cvNetEx = new ElvaRiaPackageUtil.CvNetEx())
                {
                    if (cvNetEx.IsLocalLibraryServer())
                    {
                        localServerIp = cvNetEx.GetLocalServerIp().ToString();
                    }
                    else
                    {
                        localServerIp = cvNetEx.GetRemoteServerIP();
                    }
                }

                localServerPort = 9053;
            }
            return ElvaRia.Upload.Components.Net.HostInfoManager.GetHostUrl(
                localServerIp,
                localServerPort);
        }
        /// <summary>
        /// Subscribes to RequestAccepted before Start so that no accepted request can arrive
        /// without the handler attached. The server listens only on loopback, at the port
        /// ServerUtil.GetLocalPort returns. Address and port are stored after Start returns and are
        /// then passed to HostServiceProvider.SetLocalCacheServerAddress.
        /// </summary>
        private static void InitializeLocalTcpServerService(IServiceProvider parentProvider)
        {
            // The TCP server comes from its own provider, built from parentProvider and kept apart
            // from basicServices.
            localTcpServerServiceProvider = LocalTcpServerServiceProvider.CreateBasicServices(parentProvider);
            ITcpServer tcpServer = ServiceProviderExtension.GetService<ITcpServer>(localTcpServerServiceProvider);
            tcpServer.RequestAccepted += new EventHandler<TcpServerEventArgs>(tcpServer_RequestAccepted);

            IPAddress serverAddress = IPAddress.Loopback;
            int serverPort = ServerUtil.GetLocalPort();
            TcpServerParameters para = new TcpServerParameters()
            {
                Address = serverAddress,
                Port = serverPort
            };
            tcpServer.Start(para);
            localServiceAddress = serverAddress;
            localServicePort = serverPort;
            //Registration
            HostServiceProvider.SetLocalCacheServerAddress(
                localServiceAddress,
                localServicePort, 
                parentProvider);
            // Set only after the registration succeeds, so a throw at any earlier step leaves
            // GetLocalServerAddress on its fallback path.
            localServiceCreated = true;
        }

        /// <summary>
        /// Reads the library paths from CvNetEx, then creates the data reader, manager, remover and
        /// process monitor and registers each under its interface.
        /// </summary>
        private static void InitializeControllers(ServiceContainer services)
        {
            SingleLoadLibraryDataReader reader = null;
            ILibraryDataManager manager = null;
            ILibraryDataRemover remover = null;
            IProcessMonitor processMonitor = null;
            string binaryDirPath = null;
            string databaseFilePath = null;
            string localCacheDirPath = null;
            string localServerAddress = null;
            using (ElvaRiaPackageUtil.CvNetEx cvNetEx = new ElvaRiaPackageUtil.CvNetEx())
            {
                binaryDirPath = cvNetEx.GetLibraryServerDataPath();
                databaseFilePath = cvNetEx.GetLibraryServerDatabasePath();
                localCacheDirPath = cvNetEx.GetLibraryServerLocalCachePath();
                // A null or empty local cache path falls back to the binary data directory.
                if (string.IsNullOrEmpty(localCacheDirPath))
                {
                    localCacheDirPath = binaryDirPath; 
                }
            }
            // Runs after InitializeLocalTcpServerService, so it already knows whether the local
            // server started.
            localServerAddress = GetLocalServerAddress(); 
            reader = new SingleLoadLibraryDataReader(services)
            {
                BinaryDirPath = binaryDirPath,
                DatabaseFilePath = databaseFilePath,
                LocalCacheDirPath = localCacheDirPath
            };
            // LoadLibraryData runs before the reader is registered and before the manager and
            // remover are created.
            reader.LoadLibraryData();
            services.AddService(typeof(ILibraryDataReader), reader);
            manager = new LibraryDataModelManager(services);
            services.AddService(typeof(ILibraryDataManager), manager);
            // The remover gets the address from GetLocalServerAddress, which is either the
            // loopback server or the fallback host.
            remover = new LibraryDataRemover(services)
            {
                LocalCacheServerAddress = localServerAddress
            };
            services.AddService(typeof(ILibraryDataRemover), remover);
            processMonitor = new HostDeletionProcessMonitor(services);
            services.AddService(typeof(IProcessMonitor), processMonitor);            
        }
        /// <summary>
        /// Commands are registered under their concrete classes, so they must be looked up by
        /// class. ServiceContainer.AddService throws if a type is already registered, so each type
        /// can appear only once across all four stages.
        /// </summary>
        private static void InitializeCommands(ServiceContainer services)
        {
            EmptyCommand emptyCommand = new EmptyCommand(services);
            services.AddService(typeof(EmptyCommand), emptyCommand);
            RemoveSelectedCommand removeSelectedCommand = new RemoveSelectedCommand(services);
            services.AddService(typeof(RemoveSelectedCommand), removeSelectedCommand);
            CancelRemovalProcessCommand cancelComamnd = new CancelRemovalProcessCommand(services);
            services.AddService(typeof(CancelRemovalProcessCommand), cancelComamnd);
        }
        /// <summary>
        /// Each model controller gets this container as its parent. Its own lookups, such as
        /// LibraryRecordModelController's IRecordListSizeQuerier, therefore fall through to the
        /// services registered here and in the view-model stage.
        /// </summary>
        private static void InitializeModelControllers(ServiceContainer services)
        {
            ErrorMessageModelController errorMessenageController = new ErrorMessageModelController(services);
            services.AddService(typeof(ErrorMessageModelController), errorMessenageController);
            NotificationMessageModelController notificationMessenageController = new NotificationMessageModelController(services);
            services.AddService(typeof(NotificationMessageModelController), notificationMessenageController); 
            LibraryCategoryModelController categoryController = new LibraryCategoryModelController(services); 
            services.AddService(typeof(LibraryCategoryModelController), categoryController);
            LibraryRecordModelController recordController = new LibraryRecordModelController(services);
            services.AddService(typeof(LibraryRecordModelController), recordController);
            LibraryChapterModelController chapterController = new LibraryChapterModelController(services);
            services.AddService(typeof(LibraryChapterModelController), chapterController);
            LibraryChapterFileStatusModelController chapterFileController = 
                new LibraryChapterFileStatusModelController(services);
            services.AddService(typeof(LibraryChapterFileStatusModelController), chapterFileController);
        }
        /// <summary>
        /// Four controllers are registered under interfaces (IRecordListOrganizer,
        /// IRecordListManager, IRecordListSizeQuerier, IRecordListDisplayer) and the rest under
        /// their own classes.
        /// </summary>
        private static void InitializeViewModelControllers(ServiceContainer services)
        {
            RecordListOrganizerController orgController = new RecordListOrganizerController(services);
            services.AddService(typeof(IRecordListOrganizer), orgController); 
            RecordListManagerController managerController = new RecordListManagerController(services);
            services.AddService(typeof(IRecordListManager), managerController);
            RecordListSizeQuerierController querierController = new RecordListSizeQuerierController(services);
            services.AddService(typeof(IRecordListSizeQuerier), querierController);
            MessageViewViewModelDisplayer errMsgDisplayer = new MessageViewViewModelDisplayer(services);
            services.AddService(typeof(MessageViewViewModelDisplayer), errMsgDisplayer); 
            MainViewViewModelController mainViewController = new MainViewViewModelController(services); 
            services.AddService(typeof(MainViewViewModelController), mainViewController);
            RecordListViewViewModelController recordListViewController = new RecordListViewViewModelController(services); 
            services.AddService(typeof(RecordListViewViewModelController), recordListViewController);
            RecordListChapterFileStatusGridItemViewViewModelController chaFSGItemController = 
                new RecordListChapterFileStatusGridItemViewViewModelController(services);
            services.AddService(typeof(RecordListChapterFileStatusGridItemViewViewModelController), chaFSGItemController);
            RecordListChapterFileStatusGridViewViewModelController chaFSGController = 
                new RecordListChapterFileStatusGridViewViewModelController(services);
            services.AddService(typeof(RecordListChapterFileStatusGridViewViewModelController), chaFSGController);
            RecordListChapterGridItemViewViewModelController chaGItemController = 
                new RecordListChapterGridItemViewViewModelController(services);
            services.AddService(typeof(RecordListChapterGridItemViewViewModelController), chaGItemController);
            RecordListChapterGridViewViewModelController chaGController =
                new RecordListChapterGridViewViewModelController(services);
            services.AddService(typeof(RecordListChapterGridViewViewModelController), chaGController);
            RecordListGridItemViewViewModelController recGItemController =
                new RecordListGridItemViewViewModelController(services);
            services.AddService(typeof(RecordListGridItemViewViewModelController), recGItemController);
            RecordListGridViewViewModelController recGController =
                new RecordListGridViewViewModelController(services);
            services.AddService(typeof(RecordListGridViewViewModelController), recGController);
            LibraryCategoryTreeNodeViewViewModelController catTVNController = 
                new LibraryCategoryTreeNodeViewViewModelController(services);
            services.AddService(typeof(LibraryCategoryTreeNodeViewViewModelController), catTVNController);
            LibraryRecordTreeNodeViewViewModelController recTVNController = 
                new LibraryRecordTreeNodeViewViewModelController(services);
            services.AddService(typeof(LibraryRecordTreeNodeViewViewModelController), recTVNController);
            RecordTreeViewListTypeDisplayController recTVListTypeDisplayCtlr =
                new RecordTreeViewListTypeDisplayController(services);
            services.AddService(typeof(IRecordListDisplayer), recTVListTypeDisplayCtlr);
        }

        /// <summary>
        /// Runs for each request the loopback server accepts. It skips requests another subscriber
        /// already handled and any that arrive before basicServices is published.
        /// IRequestSocketHandler is resolved through basicServices, which also consults the parent
        /// provider. The socket and received text become a RequestSocketState, and Handled is set
        /// only when the handler accepts that state, leaving other requests to other subscribers.
        /// </summary>
        private static void tcpServer_RequestAccepted(object sender, TcpServerEventArgs e)
        {
            if (e.Handled || basicServices == null)
                return;

            IRequestSocketHandler handler = ServiceProviderExtension.GetService<IRequestSocketHandler>(basicServices);
            System.Net.Sockets.Socket socket = e.Handler;
            string content = e.Content;

            RequestSocketState state = HttpWebRequestUtil.GetState(socket, content);
            if (handler.CanHandle(state))
            {
                handler.Handle(state);
                e.Handled = true;
            }
        }
    }
}
