/*
 * Builds, once per process, a ServiceContainer holding the upload accelerator's services.
 * IntializeServices runs under a ThreadSafeAccessor token and calls five steps in order: read
 * settings into static fields, check folder and registry permissions, register base components,
 * register the file searcher and managers, then the search, notification and space services. Each
 * component constructed with the container sees everything registered before it, so the order of
 * registrations matters. A Displayer set before initialization receives status messages along the
 * way. LogWriter, at the end, routes ILogWriter calls to the package logger.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Net;
using System.Security;
using ElvaRia.Data.Local;
using ElvaRia.Data.Local.Controllers;
using ElvaRia.Upload.Accelerate.Services.Controllers;
using ElvaRia.Upload.Accelerate.Services.Properties;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.Files;
using ElvaRia.Upload.Components.Conversion;
using ElvaRia.Upload.Components.Net;
using ElvaRiaPackageUtil;
using Microsoft.Win32;

namespace ElvaRia.Upload.Accelerate.Services
{
    public static class ServerServiceProvider
    {
        /// <summary>
        /// Relative directory name handed to CvTempFileController for temporary files.
        /// </summary>
        private const string TEMPORARY_DIR_PATH = @"ElvaRia\ElvaRia.Upload.Accelerate.Services\";
        /// <summary>
        /// Registry value under the ElvaRia Home key that asks for a local cache cleanup on the
        /// next start; read and reset by ShouldCleanUpRepositoryWhileStartingUp.
        /// </summary>
        private const string CLEAN_LOCAL_CACHE_KEY_NAME = "AcceleratorCleanLocalCacheOnNextStart";
        /// <summary>
        /// Placed first in the location list that SetupAccelerator hands to the file searcher.
        /// </summary>
        public static readonly DataLocations BaseLocation = DataLocations.Library;
        /// <summary>
        /// Passed by reference to ThreadSafeAccessor so that IntializeServices runs for one caller
        /// at a time.
        /// </summary>
        private static int serviceAccessToken;
        /// <summary>
        /// Set only after all five steps finish without throwing; later calls then return at once.
        /// </summary>
        private static bool serviceInitialized;
        private static bool enableLocalSearchProvider;
        private static bool enableDataArchiver;
        private static int databaseCheckInterval;
        private static bool packageFileCachingEnabled;
        private static long minimumSpaceInLocalCache;
        private static bool cleaningUpRepositoryWhileStartingUp;
        private static int retrieveFileTimeout;
        private static int reindexIntervalHours;
        /// <summary>
        /// Filled from the same DatabaseCheckIntervalMilliseconds setting as databaseCheckInterval.
        /// </summary>
        private static int eventHandlingTimeout;
        private static int numberOfErrorTry;
        private static string binaryDirPath;
        private static string databaseFilePath;
        private static string localCacheDataDirPath;
        private static ServiceContainer services;
        private static IDisplayer displayer;
        /// <summary>
        /// Locations parsed from the AdditionalSyncLocations setting; SetupAccelerator adds them
        /// after BaseLocation.
        /// </summary>
        private static List<DataLocations> additionalSyncLocations = new List<DataLocations>();

        /// <summary>
        /// Null until IntializeServices has created the container.
        /// </summary>
        public static ServiceContainer Services
        {
            get { return services; }
        }

        public static IDisplayer Displayer
        {
            get { return displayer; }
            set
            {
                if (displayer != value)
                    displayer = value;
            }
        }

        /// <summary>
        /// Returns the live list itself, so changes made through it reach the same instance used
        /// during setup.
        /// </summary>
        public static List<DataLocations> AdditionalSyncLocations
        {
            get { return additionalSyncLocations; }
        }

        public static void IntializeServices(IServiceProvider parentProvider)
        {
            // Held across the whole setup so concurrent callers wait, then see serviceInitialized
            // and return; the finally block gives the token back even when a step throws or the
            // early return is taken.
            ThreadSafeAccessor.AcquireAccess(ref serviceAccessToken);
            try
            {
                if (serviceInitialized)
                    return;

                // The parent provider lets lookups fall back to services registered outside this
                // container.
                services = new ServiceContainer(parentProvider);

                InitializeParameters(services);

                // Runs after the paths are read and before anything is created, so a missing right
                // stops setup with an IOException or SecurityException.
                VerifyAccessPermissions(services);

                SetupEnvironment(services);

                SetupAccelerator(services);

                SetupLocalServices(services);

                serviceInitialized = true;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref serviceAccessToken);
            }
        }

        /// <summary>
        /// Copies settings and LibraryInfo paths into the static fields the later steps read, so it
        /// must run first.
        /// </summary>
        private static void InitializeParameters(ServiceContainer services)
        {
            if(displayer != null)
                displayer.Message = "Retrieving library service details...";

            //service parameters
            retrieveFileTimeout = Settings.Default.FileRetrieveTimeoutMilliseconds;
            reindexIntervalHours = Settings.Default.ReindexIntervalHours;
            eventHandlingTimeout = Settings.Default.DatabaseCheckIntervalMilliseconds;
            numberOfErrorTry = Settings.Default.MaxNumberOfNotificationClientErrorTry;

            //feature available
            enableLocalSearchProvider = Settings.Default.EnableLocalSearchProvider;
            enableDataArchiver = Settings.Default.EnableArchiver;

            databaseCheckInterval = Settings.Default.DatabaseCheckIntervalMilliseconds;
            packageFileCachingEnabled = Settings.Default.EnablePackageFileCaching;

            minimumSpaceInLocalCache = Settings.Default.MinimumSpaceInLocalCacheRepository;
            // Reading this flag also resets it in the registry, so it is consulted once per start.
            cleaningUpRepositoryWhileStartingUp = ShouldCleanUpRepositoryWhileStartingUp();

            binaryDirPath = LibraryInfo.BinaryDirPath;
            databaseFilePath = LibraryInfo.DatabaseFilePath;
            localCacheDataDirPath = LibraryInfo.LocalCacheDirPath;

            // Pipe-separated enum names; for example "Library| Library" adds Library once, because
            // the second entry has a leading space and is not a defined name.
            string syncLocationsString = Settings.Default.AdditionalSyncLocations;
            if (!string.IsNullOrEmpty(syncLocationsString))
            {
                string[] syncLocations = syncLocationsString.Split('|');
                DataLocations location;
                foreach (string s in syncLocations)
                {
                    location = DataLocations.Library;
                    // IsDefined needs an exact, case-sensitive name, so unknown or padded entries
                    // are skipped without an error.
                    if (Enum.IsDefined(typeof(DataLocations), s))
                    {
                        location = (DataLocations)Enum.Parse(typeof(DataLocations), s);
                        additionalSyncLocations.Add(location);
                    }
                }
            }
        }

        /// <summary>
        /// Checks the three folders and two registry keys in turn; the first failure stops setup.
        /// </summary>
        private static void VerifyAccessPermissions(ServiceContainer services)
        {
            try
            {
                EnvironmentAnalyst.AnalzyeFolderPermissionsBinaryDirPath(binaryDirPath);
            }
            catch (Exception ex)
            {
                // The wrapping names the area that failed and keeps the original exception as
                // InnerException.
                throw new IOException(string.Format("Error occurred while verifying binary data path.  {0}", ex.Message), ex);
            }

            try
            {
                EnvironmentAnalyst.AnalzyeFolderPermissionsDatabaseFileDirPath(databaseFilePath);
            }
            catch (Exception ex)
            {
                throw new IOException(string.Format("Error occurred while verifying database file.  {0}", ex.Message), ex);
            }

            try
            {
                EnvironmentAnalyst.AnalzyeFolderPermissionsLocalCacheDirPath(localCacheDataDirPath);
            }
            catch (Exception ex)
            {
                throw new IOException(string.Format("Error occurred while verifying local cache path.  {0}", ex.Message), ex);
            }

            string regPath = null;
            try
            {
                regPath = @"SOFTWARE\ElvaRia\ElvaRia Library";
                EnvironmentAnalyst.AnalyzeRegistryPermission(regPath);
            }
            catch (Exception ex)
            {
                // Registry failures are raised as SecurityException, folder failures as
                // IOException, so callers can tell them apart.
                throw new SecurityException(string.Format("Error occurred while verifying library registry permission.  {0}", ex.Message), ex);
            }

            try
            {
                regPath = @"SOFTWARE\ElvaRia\ElvaRia Home";
                EnvironmentAnalyst.AnalyzeRegistryPermission(regPath);
            }
            catch (Exception ex)
            {
                throw new SecurityException(string.Format("Error occurred while verifying online registry permission.  {0}", ex.Message), ex);
            }
        }

        /// <summary>
        /// Registers the base components; the managers and controllers built with the container
        /// come after the plain objects they may look up.
        /// </summary>
        private static void SetupEnvironment(ServiceContainer services)
        {
            CvCalculator calculator = new CvCalculator();
            services.AddService(typeof (CvCalculator), calculator);

            CvCrypto crypto = new CvCrypto();
            services.AddService(typeof (CvCrypto), crypto);

            CvTempFileController tempFileController = new CvTempFileController(TEMPORARY_DIR_PATH);
            services.AddService(typeof (CvTempFileController), tempFileController);

            CvHomeUser homeUser = new CvHomeUser();
            services.AddService(typeof (CvHomeUser), homeUser);
            // A proxy is registered only when the user settings supply one, while CvHomeAdmin gets
            // the same proxy even when it is null.
            IWebProxy proxy = homeUser.Proxy;
            if(proxy != null)
                services.AddService(typeof(IWebProxy), proxy);

            CvHomeAdmin homeAdmin = new CvHomeAdmin
                                        {
                                            Proxy = proxy
                                        };
            services.AddService(typeof (CvHomeAdmin), homeAdmin);

            FileSyncManager fileSyncManager = new FileSyncManager(services);
            services.AddService(typeof (FileSyncManager), fileSyncManager);

            CvImageConverter imageConverter = new CvImageConverter(services);
            services.AddService(typeof(CvImageConverter), imageConverter);

            FileSyncController fileSyncController = new FileSyncController(services);
            services.AddService(typeof(FileSyncController), fileSyncController);

            ILogWriter logWriter = new LogWriter();
            services.AddService(typeof (ILogWriter), logWriter);

            IProgressDisplayer progressDisplayer = new Controllers.ProgressDisplayer();
            services.AddService(typeof(IProgressDisplayer), progressDisplayer);

            VideoFileInfoManager fileInfoManager = new VideoFileInfoManager(services);
            services.AddService(typeof (VideoFileInfoManager), fileInfoManager);

            VideoFileInfoController fileInfoController = new VideoFileInfoController(services);
            services.AddService(typeof (VideoFileInfoController), fileInfoController);

            RecordResolutionResolver recordResolutionResolver = new RecordResolutionResolver(services);
            services.AddService(typeof (RecordResolutionResolver), recordResolutionResolver);

            // The monitor's port argument is filled from databaseCheckInterval, the
            // DatabaseCheckIntervalMilliseconds setting.
            int streamPort = databaseCheckInterval;
            IDataChangeMonitor syncDataMonitor =
                DataChangeMonitorFactory.CreateSyncLibraryDataChangeMonitor(services, databaseFilePath, streamPort);
            // Monitoring starts before the monitor is registered, so it is already running when
            // later services find it.
            syncDataMonitor.StartMonitoring();
            services.AddService(typeof(IDataChangeMonitor), syncDataMonitor);

            ILibraryInfoManager libraryInfoManager = LibraryInfoMangerFactory.CreateLocalLibraryInfoManager(services,
                                                                                                            databaseFilePath,
                                                                                                            binaryDirPath);
            // The progress displayer is never null here; the message goes to its IDisplayer side.
            if (progressDisplayer != null)
                progressDisplayer.Message = "Retrieving library server video data...";
            // Data is loaded before registration, so the manager enters the container only after
            // InitializeData succeeds; an exception here aborts setup.
            libraryInfoManager.InitializeData();
            services.AddService(typeof (ILibraryInfoManager), libraryInfoManager);

            RecordResolutionAnalyzer recordResolutionAnalyzer = new RecordResolutionAnalyzer(services);
            services.AddService(typeof (RecordResolutionAnalyzer), recordResolutionAnalyzer);

            // With the archiver off, no ICacheDataManager is registered in this container.
            if (enableDataArchiver)
            {
                ICacheDataManager cacheDataManager = CacheDataManagerFactory.CreateLocalCacheDataManager(services, localCacheDataDirPath);
                services.AddService(typeof (ICacheDataManager), cacheDataManager);
            }
        }

        /// <summary>
        /// Builds the file searcher over the sync locations and registers the setting and sync
        /// report managers.
        /// </summary>
        private static void SetupAccelerator(ServiceContainer services)
        {
            // BaseLocation comes first, then the additional locations in setting order; with
            // setting "Library" the list holds Library twice.
            List<DataLocations> dataLocations = new List<DataLocations>();
            dataLocations.Add(BaseLocation);
            dataLocations.AddRange(additionalSyncLocations);

            FileSearchProgress fileSearchProgress = new FileSearchProgress();
            services.AddService(typeof (FileSearchProgress), fileSearchProgress);
            // One FileSearchProgress instance answers both FileSearchProgress and IDisplayer
            // lookups.
            services.AddService(typeof (IDisplayer), fileSearchProgress);

            IFileSearcher fileSearcher = null;
            // With the local provider on, the IFileSearcherProviderType setting chooses: "File"
            // builds the library file searcher, "Package" a package searcher over the
            // IFileSearcherSourceUrl folder, and any other value leaves fileSearcher null.
            if (enableLocalSearchProvider)
            {
                string type = Settings.Default.IFileSearcherProviderType;
                if (type == "File")
                {
                    fileSearcher = FileSearcherFactory.CreateLibraryFileSearcher(services, binaryDirPath,
                                                                                      databaseFilePath, dataLocations,
                                                                                      localCacheDataDirPath, enableDataArchiver);
                }
                else if (type == "Package")
                {
                    string packageContainerDirPath =
                        Settings.Default.IFileSearcherSourceUrl;
                    fileSearcher = FileSearcherFactory.CreateLocalPackageFileSearcher(services, packageContainerDirPath,
                                                                     dataLocations, packageFileCachingEnabled);
                }
            }
            else
            {
                fileSearcher = FileSearcherFactory.CreateLibraryFileSearcher(services, binaryDirPath,
                                                                                  databaseFilePath, dataLocations,
                                                                                  localCacheDataDirPath, enableDataArchiver);
            }
            // ServiceContainer.AddService rejects a null instance with ArgumentNullException, so
            // an unrecognized provider type stops initialization here.
            services.AddService(typeof(IFileSearcher), fileSearcher);

            ISimpleSettingManager simpleSettingManager = SimpleSettingManagerFactory.CreateLocalSimpleSettingManager(services);
            services.AddService(typeof(ISimpleSettingManager), simpleSettingManager);

            ISyncReportManager syncReportManager = SyncReportManagerFactory.CreateLocalSyncReportManager(services);
            services.AddService(typeof(ISyncReportManager), syncReportManager);
        }

        /// <summary>
        /// Registers the search, notification and space services from the stored settings, then
        /// runs the requested cache cleanup.
        /// </summary>
        private static void SetupLocalServices(ServiceContainer services)
        {
            // The setting is whole hours; 24 gives an interval of one day.
            TimeSpan reIndexInterval = new TimeSpan(reindexIntervalHours, 0, 0);
            LibraryFileSearchManager searchManager = new LibraryFileSearchManager(services)
                                                         {
                                                             ReIndexInterval = reIndexInterval,
                                                             RetrieveFileTimeout = retrieveFileTimeout
                                                         };
            services.AddService(typeof (IOnlineFileSearcher), searchManager);

            INotificationManager notificationManager = new LibraryDataNotificationManager(services)
                                                           {
                                                               IDataChangeMonitorEventHandlingTimeoutInMillisecond =
                                                                   eventHandlingTimeout,
                                                               MaxNumberOfClientErrorTry = numberOfErrorTry,
                                                           };
            services.AddService(typeof (INotificationManager), notificationManager);

            ISpaceManager spaceManager = new LibrarySpaceManager(services)
                                             {
                                                 DatabaseFilePath = databaseFilePath,
                                                 LocalCacheDirPath = localCacheDataDirPath,
                                                 MinimumSpaceInLocalCacheRepository = minimumSpaceInLocalCache
                                             };
            services.AddService(typeof (ISpaceManager), spaceManager);

            // Runs only when the registry flag asked for it; any exception from FreeUpSpace is
            // swallowed so startup still completes.
            if (cleaningUpRepositoryWhileStartingUp)
            {
                if(displayer != null)
                    displayer.Message = "Cleaning up ElvaRia Library data repository...";
                try
                {
                    spaceManager.FreeUpSpace();
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Opens the Home key for writing; a missing key gives false. A flag above zero is reset to
        /// 0 and gives true, so a request triggers one cleanup; for example 1 becomes 0 and returns
        /// true, while 0 is written back as 0 and returns false.
        /// </summary>
        private static bool ShouldCleanUpRepositoryWhileStartingUp()
        {
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home", true))
            {
                //no point in checking for RegistryKey permission.  it's NOT read-only, so we have already verified
                if(key != null)
                {
                    bool clean = false;
                    int flag = key.GetIntValue(CLEAN_LOCAL_CACHE_KEY_NAME);
                    if(flag > 0)
                    {
                        key.SetValue(CLEAN_LOCAL_CACHE_KEY_NAME, 0);
                        clean = true;
                    }
                    else
                    {
                        key.SetValue(CLEAN_LOCAL_CACHE_KEY_NAME, flag);
                    }
                    return clean;
                }
            }
            return false;
        }
    }

    /// <summary>
    /// Sends ILogWriter calls to the package LoggerManager for CvLogger.
    /// </summary>
    class LogWriter : ILogWriter
    {
        void ILogWriter.WriteLine(string format, params object[] args)
        {
            // string.Format throws FormatException when the placeholders in format do not match
            // args.
            string message = string.Format(format, args);
            // Plain lines are recorded with no exception and no trace code.
            global::ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(null, message, null);
        }

        void ILogWriter.WriteError(Exception ex, string message, string traceCode)
        {
            global::ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(ex, message, traceCode);
        }

        /// <summary>
        /// Runs once, before LogWriter is first used: creates both CvLog objects, initializes the
        /// package logger, sets its file prefix, then points the components' LoggerManager at that
        /// same logger instance so both write through it.
        /// </summary>
        static LogWriter()
        {
            new ElvaRia.Upload.Components.CvLog();
            new ElvaRiaPackageUtil.CvLog();
            global::ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.InitializeLogger();
            global::ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.Logger.FilePrefix = "ElvaRia.Upload.Accelerate.Services.Log";

            global::ElvaRiaPackageUtil.Log.LoggerManager<ElvaRia.Upload.Components.CvLogger>.Logger =
                global::ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.Logger;
        }
    }
}
