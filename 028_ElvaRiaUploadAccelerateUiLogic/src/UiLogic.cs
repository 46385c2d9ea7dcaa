/*
 * Builds one process-wide service container the first time LogicServiceProvider is touched.
 * Settings are read first, then models, environment objects, accelerator components and local
 * controllers are registered in that order. Later steps read static fields set by earlier ones and
 * look up earlier registrations. UiServiceInitializer hands over the displayer, runs four startup
 * inspectors in a fixed order, and only then loads library data and starts the change monitor.
 * LogWriter sends both plain lines and errors into one shared logger that its static constructor
 * configures once.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.ComponentModel.Design;


using System.ServiceModel;

using ElvaRia.Upload.Accelerate;
using ElvaRia.Upload.Accelerate.Clients.Controllers;
using ElvaRia.Upload.Accelerate.Controllers;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Accelerate.UiLogic;
using ElvaRia.Upload.Accelerate.UiLogic.Models;
using ElvaRia.Upload.Accelerate.UiLogic.Properties;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.Files;
using ElvaRia.Upload.Components.Conversion;
using ElvaRia.Upload.Components.Net;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;
using ElvaRia.Upload.Accelerate.UiLogic.Controllers;
using ElvaRia.Data.Local;

using System.Net;
using System.IO;



namespace ElvaRia.Upload.Accelerate.UiLogic
{
    /// <summary>
    ///  ILogWriter implementation
    /// </summary>
    class LogWriter : ILogWriter
    {
        /// <summary>
        /// Write single line log 
        /// </summary>
        void ILogWriter.WriteLine(string format, params object[] args)
        {
            // string.Format throws FormatException if the format refers to more arguments than
            // were passed.
            string msg = string.Format(format, args);
            ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(null, msg, null);
        }

        /// <summary>
        ///  Write error log
        /// </summary>
        void ILogWriter.WriteError(Exception ex, string message, string traceCode)
        {
            ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(ex, message, traceCode);
        }

        /// <summary>
        /// Runs once, before the first LogWriter is created in SetupEnvironment. After the logger
        /// is initialised and given its file prefix, the Components logger is pointed at the same
        /// instance, so both logger types write to one file.
        /// </summary>
        static LogWriter()
        {
            //Add Resource
            new ElvaRia.Upload.Components.CvLog();
            new ElvaRiaPackageUtil.CvLog();
            ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.InitializeLogger();
            ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.Logger.FilePrefix = "ElvaRia.Upload.Accelerate.Windows.Log";

            ElvaRiaPackageUtil.Log.LoggerManager<ElvaRia.Upload.Components.CvLogger>.Logger = ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.Logger; 
        }
    }

    /// <summary>
    /// The logic logic service provider 
    /// </summary>
    public static class LogicServiceProvider
    {
        #region Private Const variables
        /// <summary>
        /// Relative sub-path handed to CvTempFileController together with workingDirPath.
        /// </summary>
        private const string TEMPORARY_DIR_PATH = "ElvaRia\\ElvaRia.Upload.Accelerate.Windows\\";
        #endregion

        #region Parameters' fields
        /// <summary>
        /// Set in InitializeParameters. It chooses between local and remote IP discovery and
        /// decides the default converter choice.
        /// </summary>
        private static bool isLocalServer = false;

        private static int reconnectionIntervalInMillisecond;

        private static FileSearcherTypes fileSearcherType;

        /// <summary>
        /// Distinct converter types in setting order. An empty list means CreateIFileConverter
        /// applies its defaults.
        /// </summary>
        private static List<ConverterTypes> fileConverterTypes;

        /// <summary>
        /// Either an absolute path or the setting's empty or null value as read.
        /// </summary>
        private static string workingDirPath;

        /// <summary>
        /// Decides whether ICacheDataManager is registered at all.
        /// </summary>
        private static bool enableDataArchiver;
        #endregion

        #region Service fields
        /// <summary>
        /// Null when no server IP could be found; see GetHostUri.
        /// </summary>
        private static Uri hostUri;

        private static ServiceContainer services;

        private static IDisplayer displayer;
        #endregion

        #region Util properties(HostUri/Services/Displayer) to access internal fields
        public static Uri HostUri { get { return hostUri; } }

        /// <summary>
        /// Exposes the live container, so anything a caller adds is seen by all later lookups.
        /// </summary>
        public static ServiceContainer Services { get { return services; } }

        /// <summary>
        /// This field is separate from the IDisplayer registered in the container, which is the
        /// FileSearchProgress model.
        /// </summary>
        public static IDisplayer Displayer
        {
            get { return displayer; }
            set
            {
                if (displayer != value)
                {
                    displayer = value;
                }
            }
        }
        #endregion

        #region Constructors
        /// <summary>
        /// The order is required. InitializeParameters fills hostUri, workingDirPath and the type
        /// selections that later steps read, and SetupEnvironment registers CvTempFileController,
        /// which SetupAcceleratorComponents looks up. An exception here surfaces as
        /// TypeInitializationException, and the type stays unusable for the rest of the process.
        /// </summary>
        static LogicServiceProvider()
        {
            services = new ServiceContainer();

            InitializeParameters(services);

            IntializeModels(services);

            SetupEnvironment(services);

            SetupAcceleratorComponents(services);

            SetupLocalControllers(services);
        }
        #endregion

        #region Public methods
        /// <summary>
        /// Initialize services
        /// </summary>
        public static void IntializeServices(IServiceProvider parentProvider)
        {
            // Library data is loaded before monitoring starts. Status messages are skipped when no
            // displayer has been set.
            ILibraryInfoManager manager = services.GetService<ILibraryInfoManager>();
            if (displayer != null)
                displayer.Message = "Retrieving library server video data from remote server...";
            manager.InitializeData();

            IDataChangeMonitor monitor = services.GetService<IDataChangeMonitor>();
            if (displayer != null)
                displayer.Message = "Starting library data change monitor...";
            monitor.StartMonitoring();
        }
        #endregion

        #region Initialization methods
        /// <summary>
        /// Get server IP address stored in application settings.
        /// </summary>
        /// <param name="services"></param>
        private static void InitializeParameters(ServiceContainer services)
        {
            #region Get parameters from setting
            string serverIp = Properties.Settings.Default.IFileRepositoryServiceIp;
            var serverPort = Properties.Settings.Default.IFileRepositoryServicePort;

            using (var net = new CvNetEx())
            {
                isLocalServer = net.IsLocalLibraryServer();

                // A configured IP always wins. Local or remote discovery runs only when the
                // setting is empty.
                if (string.IsNullOrEmpty(serverIp))
                {
                    if (isLocalServer)
                        serverIp = net.GetLocalServerIp().ToString();
                    else
                        serverIp = net.GetRemoteServerIP();
                }
            }

            hostUri = GetHostUri(serverIp, serverPort);

            reconnectionIntervalInMillisecond = Properties.Settings.Default.ReconnectionIntervalInMillisecond;

            fileSearcherType = FileSearcherTypes.FileSearcher;
            string searcherType = Properties.Settings.Default.IFileSearcherType;
            // Enum.IsDefined with a string matches exact, case-sensitive names. So
            // "SyncFileSearcher" is parsed, while "syncfilesearcher" or a numeric string keeps the
            // default.
            if (Enum.IsDefined(typeof(FileSearcherTypes), searcherType))
            {
                fileSearcherType = (FileSearcherTypes)Enum.Parse(typeof(FileSearcherTypes), searcherType);
            }

            fileConverterTypes = new List<ConverterTypes>();
            string converterTypes = Properties.Settings.Default.IFileConverterTypes;
            if (!String.IsNullOrEmpty(converterTypes))
            {
                Type enumType = typeof(ConverterTypes);
                // For example, "CvH264Converter|Foo|CvH264Converter" yields [CvH264Converter]. The
                // unknown name is skipped and the repeat is dropped.
                string[] types = converterTypes.Split(new char[] { '|' });
                foreach (string e in types)
                {
                    if (Enum.IsDefined(enumType, e))
                    {
                        var ct = (ConverterTypes)Enum.Parse(enumType, e);
                        if (!fileConverterTypes.Contains(ct))
                            fileConverterTypes.Add(ct);
                    }
                }
            }

            enableDataArchiver = Properties.Settings.Default.EnableArchiver;

            workingDirPath = Properties.Settings.Default.WorkingDirectoryPath;
            if (!string.IsNullOrEmpty(workingDirPath))
            {
                // A relative path is resolved against the process's current directory at the time
                // of first access.
                workingDirPath = Path.GetFullPath(workingDirPath);
            }
            #endregion

        }

        /// <summary>
        /// Intialize models
        /// </summary>
        /// <param name="services"></param>
        private static void IntializeModels(ServiceContainer services)
        {
            var fileConversionProgress = new FileConversionProgress();
            services.AddService(typeof(FileConversionProgress), fileConversionProgress);

            var fileSearchProgress = new FileSearchProgress();
            services.AddService(typeof(FileSearchProgress), fileSearchProgress);
            // The same FileSearchProgress instance is also the container's IDisplayer, so
            // container lookups of IDisplayer get this model.
            services.AddService(typeof(IDisplayer), fileSearchProgress);

            var fileUploadProgress = new FileUploadProgress();
            services.AddService(typeof(FileUploadProgress), fileUploadProgress);

            var codecInfo = new CodecInfo();
            services.AddService(typeof(CodecInfo), codecInfo);

            var simpleSetting = new SimpleSetting();
            services.AddService(typeof(SimpleSetting), simpleSetting);

            var splashContent = new SplashContent();
            services.AddService(typeof(SplashContent), splashContent);
        }

        /// <summary>
        /// Setup/Register environment
        /// </summary>
        /// <param name="services"></param>
        private static void SetupEnvironment(ServiceContainer services)
        {
            var calculator = new CvCalculator();
            services.AddService(typeof(CvCalculator), calculator);

            var crypto = new CvCrypto();
            services.AddService(typeof(CvCrypto), crypto);

            var controller = new CvTempFileController(workingDirPath, TEMPORARY_DIR_PATH);
            services.AddService(typeof(CvTempFileController), controller);

            var user = new CvHomeUser();
            services.AddService(typeof(CvHomeUser), user);

            // IWebProxy is registered only when non-null, while the admin object receives the same
            // value even when it is null.
            IWebProxy proxy = user.Proxy;
            if (proxy != null)
            {
                services.AddService(typeof(IWebProxy), proxy);
            }

            var admin = new CvHomeAdmin() { Proxy = proxy };
            services.AddService(typeof(CvHomeAdmin), admin);

            // From here on, components receive the container itself, which already holds the
            // models and the entries registered above.
            var fileSyncManager = new FileSyncManager(services);
            services.AddService(typeof(FileSyncManager), fileSyncManager);

            var imageConverter = new CvImageConverter(services);
            services.AddService(typeof(CvImageConverter), imageConverter);

            var fileSyncController = new FileSyncController(services);
            services.AddService(typeof(FileSyncController), fileSyncController);

            // The first construction of LogWriter triggers its static logger setup.
            ILogWriter logWriter = new LogWriter();
            services.AddService(typeof(ILogWriter), logWriter);

            IProgressDisplayer progressDisplayer = new Displayer();
            services.AddService(typeof(IProgressDisplayer), progressDisplayer);

            // for Video info
            var videoFileInfoManager = new VideoFileInfoManager(services);
            services.AddService(typeof(VideoFileInfoManager), videoFileInfoManager);

            var videoFileInfoController = new VideoFileInfoController(services);
            services.AddService(typeof(VideoFileInfoController), videoFileInfoController);

            var resolutionResolver = new RecordResolutionResolver(services);
            services.AddService(typeof(RecordResolutionResolver), resolutionResolver);

            var resolutionAnalyzer = new RecordResolutionAnalyzer(services);
            services.AddService(typeof(RecordResolutionAnalyzer), resolutionAnalyzer);

            // hostUri may be null at this point if no server IP was found.
            var monitor = DataChangeMonitorFactory.CreateRemoteSyncLibraryDataChangeMonitor(services, hostUri, reconnectionIntervalInMillisecond);
            services.AddService(typeof(IDataChangeMonitor), monitor);

            var manager = LibraryInfoMangerFactory.CreateRemoteLibraryInfoManager(services, hostUri);
            services.AddService(typeof(ILibraryInfoManager), manager);

            var codecInfoManager = CodecInfoManagerFactory.CreateIntelCodecInfoManager(services);
            services.AddService(typeof(ICodecInfoManager), codecInfoManager);

            ICacheDataManager cacheDataManager = null;
            // Without the archiver setting nothing is registered, so a lookup of ICacheDataManager
            // returns null.
            if (enableDataArchiver)
            {
                cacheDataManager = CacheDataManagerFactory.CreateRemoteCacheDataManager(services, hostUri);
                services.AddService(typeof(ICacheDataManager), cacheDataManager);
            }
        }

        /// <summary>
        /// Setup/Register Accelerator component services
        /// </summary>
        /// <param name="services"></param>
        private static void SetupAcceleratorComponents(ServiceContainer services)
        {
            var tempController = services.GetService<CvTempFileController>();

            // The converter works in the temp controller's TempPath, not in the raw workingDirPath
            // setting.
            string tempDir = tempController.TempPath;
            IFileConverter converter = CreateIFileConverter(services, tempDir);
            services.AddService(typeof(IFileConverter), converter);

            IFileSearcher searcher = CreateIFileSearcher(services);
            services.AddService(typeof(IFileSearcher), searcher);

            IFileUploader uploader = FileUploaderFactory.CreateVideoFileUploaderToAzure(services);
            services.AddService(typeof(IFileUploader), uploader);

            ISimpleSettingManager simpleSettingManager = SimpleSettingManagerFactory.CreateLocalSimpleSettingManager(services);
            services.AddService(typeof(ISimpleSettingManager), simpleSettingManager);

            ISyncReportManager syncReportMan = SyncReportManagerFactory.CreateRemoteSyncReportManager(services, hostUri);
            services.AddService(typeof(ISyncReportManager), syncReportMan);

            ISampleDataManager sampleManager = SampleDataManagerFactory.CreateLocalManager(services);
            services.AddService(typeof(ISampleDataManager), sampleManager);
        }

        /// <summary>
        /// Create IFileConverter
        /// </summary>
        /// <param name="services"></param>
        /// <returns></returns>
        private static IFileConverter CreateIFileConverter(ServiceContainer services, string workingDirPath)
        {
            // The workingDirPath parameter hides the static field and here carries the temp path.
            // With an empty list, a local server gets a composite of the two named types and a
            // remote one gets the single H264 converter. One entry gives that converter, and
            // unknown types fall back to H264. Two or more entries give a composite in setting
            // order.
            IFileConverter converter = null;
            if (fileConverterTypes.Count == 0)
            {
                if (isLocalServer)
                    converter = FileConverterFactory.CreateCompositConverter(services, workingDirPath, new List<ConverterTypes>() { ConverterTypes.CvH264Converter, ConverterTypes.ElecardH264GpgpuConverter });
                else
                    converter = FileConverterFactory.CreateH264Converter(services, workingDirPath);
            }
            else
            {
                if (fileConverterTypes.Count == 1)
                {
                    ConverterTypes cType = fileConverterTypes[0];
                    switch (cType)
                    {
                        case ConverterTypes.CvH264Converter:
                            converter = FileConverterFactory.CreateH264Converter(services, workingDirPath);
                            break;

                        case ConverterTypes.ElecardH264GpgpuConverter:
                            converter = FileConverterFactory.CreateH264ElecardConverter(services, workingDirPath);
                            break;

                        default:
                            converter = FileConverterFactory.CreateH264Converter(services, workingDirPath);
                            break;
                    }
                }
                else
                {
                    converter = FileConverterFactory.CreateCompositConverter(services, workingDirPath, fileConverterTypes.ToList());
                }
            }
            return converter;
        }

        /// <summary>
        /// Create IFileSearcher
        /// </summary>
        /// <param name="services"></param>
        /// <returns></returns>
        private static IFileSearcher CreateIFileSearcher(ServiceContainer services)
        {
            IFileSearcher searcher = null;
            // The default branch covers integer values cast outside the defined enum members.
            switch(fileSearcherType)
            {
                case FileSearcherTypes.FileSearcher:
                    searcher = FileSearcherFactory.CreateRemoteFileSearcher(services, hostUri);
                    break;
                case FileSearcherTypes.SyncFileSearcher:
                    searcher = FileSearcherFactory.CreateRemoteSyncFileSearcher(services, hostUri);
                    break;
                default:
                    searcher = FileSearcherFactory.CreateRemoteFileSearcher(services, hostUri);
                    break;
            }
            return searcher;
        }

        /// <summary>
        /// Setup/Register local controllers
        /// </summary>
        /// <param name="services"></param>
        private static void SetupLocalControllers(ServiceContainer services)
        {
            var processController = new FileSyncProcessController(services);
            services.AddService(typeof(FileSyncProcessController), processController);

            // The progress calculator is created with a 10000 ms interval.
            IProgressCalculator calculator = ProgressCalculatorFactory.CreateProgressCalculatorBySyncReport(services, 10000/*ms*/);

            services.AddService(typeof(IProgressCalculator), calculator);
        }

        /// <summary>
        /// Get host URI
        /// </summary>
        /// <param name="serverIp"></param>
        /// <param name="hostPort"></param>
        /// <returns></returns>
        private static Uri GetHostUri(string serverIp, int hostPort)
        {
            // No server IP: no host URI, which the host communication inspector reports.
            if (string.IsNullOrEmpty(serverIp))
                return null;
            string uriText = string.Format("{0}://{1}:{2}", Uri.UriSchemeNetTcp, serverIp, hostPort);
            return new Uri(uriText);
        }
        #endregion
    }

    /// <summary>
    /// Touching LogicServiceProvider here runs its static constructor if it has not run yet. The
    /// displayer is set first so that later status messages reach it. Each inspector is disposed by
    /// its using block even when Inspect throws, and any throw stops the chain before
    /// IntializeServices.
    /// </summary>
    public static class UiServiceInitializer
    {
        /// <summary>
        /// initialize ui services
        /// </summary>
        /// <param name="displayer"></param>
        public static void InitializeUiServices(IDisplayer displayer)
        {
            LogicServiceProvider.Displayer = displayer;
            IServiceProvider services = LogicServiceProvider.Services;

            using (var inspector = InspectorFactory.CreateOperatingSystemInspector(services, displayer))
            {
                inspector.Inspect();
            }

            using (var inspector = InspectorFactory.CreateConversionInspector(services, displayer))
            {
                inspector.Inspect();
            }

            using (var inspector = InspectorFactory.CreateProxyInspector(services, displayer))
            {
                inspector.Inspect();
            }

            // A null HostUri makes the inspector's constructor throw ArgumentNullException before
            // any check runs.
            var hostUri = LogicServiceProvider.HostUri;

            using (var inspector = Upload.Accelerate.UiLogic.Controllers.InspectorFactory.CreateHostCommunicationInspector(services, displayer, hostUri))
            {
                inspector.Inspect();
            }

            LogicServiceProvider.IntializeServices(null);
        }
    }

    /// <summary>
    /// Combines Inspect with IDisposable and IServiceProvider, so callers can scope each inspector
    /// in a using block.
    /// </summary>
    interface IInspector : IDisposable, IServiceProvider
    {
        void Inspect();
    }
}
