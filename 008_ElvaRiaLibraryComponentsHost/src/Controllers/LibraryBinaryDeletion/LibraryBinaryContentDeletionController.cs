/*
 * Runs deletion of library binary content, either synchronously through Delete or on a thread-pool
 * work item through BeginDeletion, and answers status queries about records. Both entry points
 * queue the requested record IDs into an enumeration manager, or an enumerate-all token when none
 * are given, and reset stale finished results in the reporter. They then take a single access
 * token, so only one session runs at a time. A session builds or reuses a container of process
 * services and hands the state to an IDeletionProcessor, whose completion and abort events feed a
 * bounded most-recent list of record IDs. EndDeletion signals a stop through a flag shared with
 * the running session.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Threading;
using System.Net;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Files;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Net;
using ElvaRia.Upload.Components.Conversion;
using ElvaRia.Library.Components.Host.Controllers.LibraryContentValidator;
using ElvaRia.Upload.Components.Controller.FFProbe;
using ElvaRiaPackageUtil;

namespace ElvaRia.Library.Components.Host.Controllers.LibraryBinaryDeletion
{
    /// <summary>
    /// Besides serving callers, the controller is the parent provider of the process services it
    /// creates, so those services can resolve the core container's services and anything the parent
    /// provider holds.
    /// </summary>
    internal class LibraryBinaryContentDeletionController : IDisposable, IServiceProvider, ILibraryContentDeleter
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="parentProvider"></param>
        public LibraryBinaryContentDeletionController(IServiceProvider parentProvider)
        {
            // Only wraps the service factory in a Lazy; no service exists until the first
            // GetService call, so the path properties can still be set after construction and
            // before that call.
            InitializeServicesAsync(parentProvider);

            this.stopping = false;
            this.throwExceptionInRun = false;
            this.processAccessToken = 0;
            // The initial capacity matches the cap the event handlers enforce, so the list never
            // has to grow.
            this.processedRecordIds = new List<int>(MAX_NUMBER_PROCESSED_RECORD);

            if (parentProvider != null)
                currentDisplayer = parentProvider.GetService<IDisplayer>();

            var hostServiceContext = parentProvider.GetService<HostServiceContext>();
            if (hostServiceContext != null && hostServiceContext.EnableDeletionProcessorSharing)
            {
                // With sharing enabled, the process services are published on the host context as
                // a Lazy that runs CreateProcessServices once, on first use by any Run, with this
                // controller as parent; the paths in effect at that moment are the ones every
                // later session uses.
                hostServiceContext.DeletionProcessorServiceProvider
                    = new Lazy<IServiceProvider>(() => { return this.CreateProcessServices(this); }, LazyThreadSafetyMode.ExecutionAndPublication);
            }
        }

        /// <summary>
        /// Destructor
        /// </summary>
        ~LibraryBinaryContentDeletionController()
        {
            // Falls back to the same cleanup path when Dispose was never called.
            this.Dispose(false);
        }

        #region IDisposable implementation
        /// <summary>
        /// Implementation of IDisposable
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Implementation of Dispose
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    // Checking IsValueCreated avoids building the whole container only to dispose
                    // it; ServiceContainer.Dispose disposes the IDisposable services registered in
                    // it, while shared process services on the host context are left alone.
                    if (this.services.IsValueCreated)
                    {
                        ServiceContainer optionalServiceProvider = this.services.Value;
                        if (optionalServiceProvider != null)
                            optionalServiceProvider.Dispose();
                    }
                }
                catch { }

                // Set even when disposal threw, so a second Dispose or the finalizer does not try
                // again.
                disposed = true;
            }
        }
        #endregion

        #region IServiceProvider implementation
        /// <summary>
        /// Gets service
        /// </summary>
        /// <param name="serviceType"></param>
        /// <returns></returns>
        object IServiceProvider.GetService(Type serviceType)
        {
            // Reading Value builds the core container on the first call; a type it does not hold
            // is looked up in the parent provider given to the constructor.
            if (this.services != null)
                return this.services.Value.GetService(serviceType);

            return null;
        }
        #endregion

        #region ILibraryContentDeleter implementation
        // Determine if binary deletion is enabled.
        bool ILibraryContentDeleter.IsBinaryDeletionEnabled()
        {
            return this.IsBinaryDeletionEnabledInLocal();
        }

        // Determine if input recordId is ready for binary deletion.
        bool ILibraryContentDeleter.IsBinaryReadyToDelete(int recordId)
        {
            return this.IsRecordBinaryReadyToDelete(recordId);
        }

        // Determine if input recordId is deleted.
        bool ILibraryContentDeleter.IsBinaryDeleted(int recordId)
        {
            return this.IsRecordBinaryDeleted(recordId);
        }

        // Request for most recently processed recordIds
        int[] ILibraryContentDeleter.GetProcessedRecordIds(int count)
        {
            // The list object doubles as the lock shared with both processor event handlers, and
            // ToArray copies under that lock, so callers get a snapshot. Index 0 is the most
            // recent, so a count of 3 on [9,4,7,2] gives [9,4,7]; a count above the size returns
            // all entries, and zero or a negative count returns an empty array.
            var synclockObj = this.processedRecordIds;
            lock (synclockObj)
            {
                return this.processedRecordIds.Take(count).ToArray();
            }
        }

        // Get current deletion state.
        LibraryContentDeletionState ILibraryContentDeleter.GetState()
        {
            // Holds the state of the latest session started and stays null until a session has
            // begun.
            return this.currentState;
        }

        // Get deletion result for input recordId
        LibraryContentDeletionRecordResult ILibraryContentDeleter.GetDeletionResult(int recordId)
        {
            // Builds a lookup key holding only the record ID; the call also forces creation of the
            // core container.
            var reporter = this.GetService<ILibraryContentDeletionReporter>();
            var recordData = new LibraryRecordData { Id = recordId };
            return reporter.GetRecordResult(recordData);
        }

        // Start a binary content deletion task.
        void ILibraryContentDeleter.Delete(object state)
        {
            // A null state fails the is-check too and throws.
            if (!(state is LibraryContentDeletionState))
            {
                throw new ArgumentException("state must be of type LibraryContentDeletionState");
            }

            // Order matters: IDs are queued and stale finished results reset before the run
            // starts, so both are in place by the time the processor runs.
            this.AddRecords(state);
            this.SetEnumerateAllToken(state);
            this.UpdateRecordFinishStates(state);
            // Runs on the caller's thread and rethrows errors from the run; if another session
            // already holds the access token it returns at once and leaves the IDs queued.
            this.RunProcedure(state);
        }

        // Begin a binary content deletion session.
        void ILibraryContentDeleter.BeginDeletion(object state)
        {
            if (!(state is LibraryContentDeletionState))
            {
                throw new ArgumentException("state must be of type LibraryContentDeletionState");
            }

            this.AddRecords(state);
            this.SetEnumerateAllToken(state);
            this.UpdateRecordFinishStates(state);
            // Returns as soon as the work item is queued; errors in the run are recorded on the
            // state but not rethrown.
            this.BeginProcedure(state);
        }

        // End a binary content deletion session.
        void ILibraryContentDeleter.EndDeletion()
        {
            // Only requests a stop; the running session observes it through the stopping flag.
            this.EndProcedure();
        }


        // Clear failed status by remove corresponding bit.
        void ILibraryContentDeleter.ResetFailedStatus()
        {
            // Clears the failed bit in storage and drops the reporter results of the affected
            // records.
            this.RemoveAllChaptersBinaryDeleteFailedStatus();
        }
        #endregion

        #region Properties
        /// <summary>
        /// Binary directory path accessibility
        /// </summary>
        public string BinaryDirPath
        {
            get { return this.binaryDirPath; }
            set
            {
                // Null or empty input throws; a whitespace-only string passes.
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("Binary directory path cannot be empty.");
                }

                if (this.binaryDirPath != value)
                {
                    // Normalises to exactly one trailing separator, so on Windows D:\bin and
                    // D:\bin\\ both become D:\bin\. The reporter and process services read the
                    // value only when their containers are built, so later changes do not reach
                    // them.
                    this.binaryDirPath = value.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                }
            }
        }

        /// <summary>
        /// Database file path accessibility
        /// </summary>
        public string DatabaseFilePath
        {
            get { return this.databaseFilePath; }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("Database file path cannot be empty.");
                }

                if (this.databaseFilePath != value)
                {
                    // Resolves a relative path against the current directory at set time, so
                    // lib.db becomes an absolute path that later directory changes do not affect.
                    this.databaseFilePath = Path.GetFullPath(value);
                }
            }
        }

        /// <summary>
        /// Local cache directory path accessibility
        /// </summary>
        public string LocalCacheDirPath
        {
            get { return this.localCacheDirPath; }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("Local cache directory path cannot be empty.");
                }

                if (this.localCacheDirPath != value)
                {
                    // Uses the same single-trailing-separator normalisation as BinaryDirPath.
                    this.localCacheDirPath = value.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                }
            }
        }

        /// <summary>
        /// Local cache server address accessibility
        /// </summary>
        public string LocalCacheServerAddress
        {
            get { return this.localCacheServerAddress; }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("local cache server address cannot be empty.");
                }

                if (this.localCacheServerAddress != value)
                {
                    // AltDirectorySeparatorChar is '/' on both Windows and Unix, so a value ending
                    // in "/" or "//" loses those characters.
                    this.localCacheServerAddress = value.TrimEnd(Path.AltDirectorySeparatorChar);
                }
            }
        }
        #endregion

        #region Private methods
        /// <summary>
        /// InitializeServicesAsync
        /// </summary>
        /// <param name="parentProvider"></param>
        private void InitializeServicesAsync(IServiceProvider parentProvider)
        {
            // Nothing is built here; the factory runs once, on the first Value access, and copies
            // the path fields current at that moment. ExecutionAndPublication makes concurrent
            // first callers wait for a single build.
            this.services = new Lazy<ServiceContainer>(
                () =>
                {
                    // The reporter gets this snapshot, so a later BinaryDirPath change does not
                    // reach it.
                    string binaryDirPath = this.binaryDirPath;
                    string databaseFilePath = this.databaseFilePath;
                    string localCacheDirPath = this.localCacheDirPath;

                    ILibraryDataReader dataReader = new LibraryBinaryContentDeletionDataReader(parentProvider);

                    // The container falls back to parentProvider for any type not added to it,
                    // which is where lookups such as ILibraryDataWriter and HostServiceContext go.
                    ServiceContainer serviceContainer = new ServiceContainer(parentProvider);
                    // Registered before the enumeration manager and reporter are built, so it is
                    // already resolvable if their constructors look it up.
                    serviceContainer.AddService(typeof(ILibraryDataReader), dataReader);

                    IEnumerationManager enumerationManager = new DistinctNumberEnumerationManager(serviceContainer);
                    serviceContainer.AddService(typeof(IEnumerationManager), enumerationManager);

                    ILibraryContentDeletionReporter reporter
                        = new LibraryBinaryContentDeletionReportController(serviceContainer) { BinaryDirPath = binaryDirPath };
                    serviceContainer.AddService(typeof(ILibraryContentDeletionReporter), reporter);

                    return serviceContainer;
                },
                LazyThreadSafetyMode.ExecutionAndPublication);
        }

        // Determine whether local feature enabled
        private bool IsBinaryDeletionEnabledInLocal()
        {
            // Creates and disposes a CvHomeUser on every call; nothing is cached.
            using (CvHomeUser cvUser = new CvHomeUser())
            {
                return cvUser.IsBinaryDataRemovalEnabled;
            }
        }

        // Add all records to enumeration manager to prepare running deletion thread
        private void AddRecords(object state)
        {
            var deleterState = state as LibraryContentDeletionState;
            if (deleterState == null)
                return;

            // A null or empty list adds nothing here; SetEnumerateAllToken handles that case
            // instead.
            int[] recordIds = deleterState.RecordIds;
            if (recordIds != null && recordIds.Length > 0)
            {
                IEnumerationManager enumerationManager = this.GetService<IEnumerationManager>();
                enumerationManager.AddRange(recordIds);
            }
        }

        // Set enumerate all token when no records are given
        private void SetEnumerateAllToken(object state)
        {
            var deleterState = state as LibraryContentDeletionState;
            if (deleterState == null)
                return;

            // Set enumerate all flag
            int[] recordIds = deleterState.RecordIds;
            // This is the exact complement of the condition in AddRecords, so each request queues
            // either explicit IDs or the enumerate-all token, never both.
            if (recordIds == null || recordIds.Length <= 0)
            {
                IEnumerationManager enumerationManager = this.GetService<IEnumerationManager>();
                enumerationManager.AddEnumerateAllToken();
            }
        }

        // Reset results of input records that are in a finished state
        private void UpdateRecordFinishStates(object state)
        {
            var deleterState = state as LibraryContentDeletionState;
            if (deleterState == null)
                return;

            int[] recordIds = deleterState.RecordIds;
            if (recordIds != null && recordIds.Length > 0)
            {
                ILibraryDataReader dataReader = this.GetService<ILibraryDataReader>();
                ILibraryContentDeletionReporter reporter = this.GetService<ILibraryContentDeletionReporter>();
                // Any of these four bits marks a result as finished; a result with none of them is
                // left as it is.
                ProcessStatus stateMask = ProcessStatus.BinaryDeletionCompleted | ProcessStatus.BinaryDeletionFailed | ProcessStatus.BinaryDeletionCanceling | ProcessStatus.BinaryDeletionCanceled;
                foreach (int recordId in recordIds)
                {
                    LibraryRecordData recordData = new LibraryRecordData { Id = recordId };

                    // Check if there exists result
                    LibraryContentDeletionRecordResult result = reporter.GetRecordResult(recordData);
                    // Example: a result whose status is BinaryDeletionFailed has a non-zero masked
                    // value, so it is reset before the record is processed again.
                    if ((result.Status & stateMask) > 0)
                    {
                        var ObsoleteState = ProcessStatus.Uninitialized;
                        // Reports Uninitialized for the record, so the earlier finished status is
                        // replaced.
                        LibraryContentValidatorUtil.TryReportRecordValidationResult(reporter, recordData, null, ObsoleteState);
                    }
                }
            }
        }

        // Deletion starter
        private void RunProcedure(object state)
        {
            // The token lets only one session run at a time; a caller that loses the race returns
            // silently, and its IDs stay queued in the enumeration manager.
            bool accessed = ThreadSafeAccessor.AcquireAccess(ref this.processAccessToken);
            if (!accessed)
            {
                return;
            }

            try
            {
                // Makes Run rethrow, so errors reach the synchronous caller.
                this.throwExceptionInRun = true;
                // GetState, DisplayMessage and EndProcedure all act on this state object.
                this.currentState = state as LibraryContentDeletionState;

                string message = string.Format("Starting ElvaRia binary data deletion at {0}...", DateTime.Now.ToString(@"yyyy/MM/dd, HH:mm"));
                this.DisplayMessage(message);
                currentState.ProcessStatus = ProcessStatus.BinaryDeletionStarted;

                this.Run(state);
            }
            finally
            {
                // Released on every exit, including a rethrown failure, so a later Delete or
                // BeginDeletion can start.
                ThreadSafeAccessor.ReturnAccess(ref this.processAccessToken);
            }
        }

        // Deletion starter -- begin session
        private void BeginProcedure(object state)
        {
            // Uses the same single-session gate as RunProcedure, but here the token is held until
            // the background work ends.
            bool accessed = ThreadSafeAccessor.AcquireAccess(ref this.processAccessToken);
            if (!accessed)
            {
                return;
            }

            try
            {
                // No caller waits on the work item, so errors are only recorded on the state.
                this.throwExceptionInRun = false;
                this.currentState = state as LibraryContentDeletionState;

                string message = string.Format("Starting ElvaRia binary data deletion at {0}...", DateTime.Now.ToString(@"yyyy/MM/dd, HH:mm"));
                this.DisplayMessage(message);
                currentState.ProcessStatus = ProcessStatus.BinaryDeletionStarted;

                // The token stays held after BeginProcedure returns and is released by the work
                // item, so the whole background run counts as the active session.
                ThreadPool.QueueUserWorkItem(
                    statePara =>
                    {
                        try
                        {
                            this.Run(statePara);
                        }
                        finally
                        {
                            // Released before the rerun check, so the BeginProcedure call inside
                            // RunIfNewNumber can acquire it again.
                            ThreadSafeAccessor.ReturnAccess(ref this.processAccessToken);
                        }

                        // Rerun if there is any new number came suddenly.
                        this.RunIfNewNumber(statePara);
                    },
                    state);
            }
            catch
            {
                // Reached only if queueing itself failed; the token is handed back here because no
                // work item exists to release it.
                ThreadSafeAccessor.ReturnAccess(ref this.processAccessToken);
                throw;
            }
        }

        // Deletion starter ending -- end session
        private void EndProcedure()
        {
            // A value of 1 means a session holds the token; with no session running the call does
            // nothing, so no stop request lingers for the next run.
            if (this.processAccessToken == 1)
            {
                // Run checks this flag after obtaining the processor and before starting it, and
                // clears it in its finally block.
                this.stopping = true;
                string message = string.Format("Stopping ElvaRia binary data deletion at {0}...", DateTime.Now.ToString(@"yyyy/MM/dd, HH:mm"));
                this.DisplayMessage(message);
                currentState.ProcessStatus = ProcessStatus.BinaryDeletionCanceling;
            }
        }

        // Determine if input recordId is deleted
        private bool IsRecordBinaryDeleted(int recordId)
        {
            ILibraryDataReader dataReader = this.GetService<ILibraryDataReader>();

            // Get all file information (chapters) of the record
            LibraryChapterData[] chapters = dataReader.GetChildChapters(recordId);
            // A record with no chapters counts as not deleted rather than trivially deleted.
            if (chapters == null || chapters.Length <= 0)
            {
                // No chapter indicates process either not started or failed -- considered not yet deleted.
                return false;
            }

            foreach (LibraryChapterData chapter in chapters)
            {
                // Every chapter must carry all bits of BinaryDeleted; a record with two chapters
                // where only the first is deleted returns false.
                if ((chapter.FileStatus & LibraryFileStatus.BinaryDeleted) != LibraryFileStatus.BinaryDeleted)
                {
                    return false;
                }
            }

            return true;
        }

        // Determine if input recordId is ready for deletion
        private bool IsRecordBinaryReadyToDelete(int recordId)
        {
            ILibraryDataReader dataReader = this.GetService<ILibraryDataReader>();

            // Get all file information (chapters) of the record
            LibraryChapterData[] chapters = dataReader.GetChildChapters(recordId);
            if (chapters == null || chapters.Length <= 0)
            {
                // No chapter indicates process either not started or failed -- considered not ready.
                return false;
            }

            foreach (LibraryChapterData chapter in chapters)
            {
                // Applies the same all-chapters rule as IsRecordBinaryDeleted, this time to
                // ReadyToDelete.
                if ((chapter.FileStatus & LibraryFileStatus.ReadyToDelete) != LibraryFileStatus.ReadyToDelete)
                {
                    return false;
                }
            }

            return true;
        }

        // Clear failed status by remove corresponding bit.
        private void RemoveAllChaptersBinaryDeleteFailedStatus()
        {
            ILibraryDataReader dataReader = this.GetService<ILibraryDataReader>();
            // ILibraryDataWriter is not registered in the core container, so this lookup falls
            // through to the parent provider.
            ILibraryDataWriter dataWriter = this.GetService<ILibraryDataWriter>();
            ILibraryContentDeletionReporter reporter = this.GetService<ILibraryContentDeletionReporter>();

            LibraryFileStatus bitToBeCleared = LibraryFileStatus.AllBinariesDeletedFailed;

            // The IDs must be read before the bit is cleared below; afterwards no record would
            // match, and their reporter results would remain.
            int[] recordIds = dataReader.GetRecordIdsByLibraryFileStatus(bitToBeCleared);
            reporter.RemoveRecordResults(recordIds);

            dataWriter.RemoveAllChaptersFileStatus(bitToBeCleared);
        }

        // Display message with a displayer
        private void DisplayMessage(string message)
        {
            // Each sink is tried separately and its failures are swallowed, so a broken displayer
            // neither blocks the state message nor interrupts deletion.
            try
            {
                if (this.currentDisplayer != null)
                {
                    this.currentDisplayer.Message = message;
                }
            }
            catch
            { }

            try
            {
                if (this.currentState != null)
                {
                    this.currentState.Message = message;
                }
            }
            catch
            { }
        }

        /// <summary>
        /// Builds the services one deletion session needs, with this controller as parent, so the
        /// processor and its helpers can also reach the core container and, through it, the parent
        /// provider. Path fields are read once at the start, so values set afterwards do not reach
        /// these services.
        /// </summary>
        private ServiceContainer CreateProcessServices(IServiceProvider parentProvider)
        {
            string binaryDirPath = this.binaryDirPath;
            string databaseFilePath = this.databaseFilePath;
            string localCacheDirPath = this.localCacheDirPath;
            string localCacheServerAddress = this.localCacheServerAddress;

            // Create a service container for deletion process.
            ServiceContainer processServices = new ServiceContainer(parentProvider);

            // Resolve the current network proxy.
            IWebProxy proxy = null;
            using (CvNetEx netEx = new CvNetEx())
            {
                proxy = netEx.GetCurrentProxy();
            }
            // The proxy is resolved once per container and shared with CvHomeAdmin, which gets the
            // same instance. ServiceContainer refuses null, and no proxy is null.
            if (proxy != null) processServices.AddService(typeof(IWebProxy), proxy);

            CvHomeUser cvUser = new CvHomeUser();
            processServices.AddService(typeof(CvHomeUser), cvUser);

            // Gets the same proxy instance, which is null when none was resolved.
            CvHomeAdmin cvAdmin = new CvHomeAdmin { Proxy = proxy };
            processServices.AddService(typeof(CvHomeAdmin), cvAdmin);

            // Each service is registered before the next is constructed with processServices, so a
            // constructor can already resolve the services added above it.
            RecordResolutionResolver resolutionResolver = new RecordResolutionResolver(processServices);
            processServices.AddService(typeof(RecordResolutionResolver), resolutionResolver);

            VideoFileInfoController videoFileInfoController = new VideoFileInfoController(processServices);
            processServices.AddService(typeof(VideoFileInfoController), videoFileInfoController);

            VideoFileInfoManager fileMasterManager = new VideoFileInfoManager(processServices) { BinaryDirPath = binaryDirPath };
            processServices.AddService(typeof(VideoFileInfoManager), fileMasterManager);

            ILibraryDataRemover libraryDataRemover = new LibraryDataRemover(processServices) { BinaryDirPath = binaryDirPath };
            processServices.AddService(typeof(ILibraryDataRemover), libraryDataRemover);

            IFfProbeMediaReader ffProbeMedia = new FfProbeMediaReader(processServices);
            processServices.AddService(typeof(IFfProbeMediaReader), ffProbeMedia);

            // Create a content validator
            ILibraryContentValidator contentValidator = new LibraryContentMultipleValidator(processServices) { BinaryDirPath = binaryDirPath, LocalCacheDirPath = localCacheDirPath, LocalCacheServerAddress = localCacheServerAddress };
            // The validator is the only service here that receives the local cache directory and
            // server address.
            processServices.AddService(typeof(ILibraryContentValidator), contentValidator);

            // Create an enumerator dedicated for library data preparation
            ILibraryRecordEnumerator libraryEnumerator = LibraryRecordEnumeratorFactory.CreateLibraryBinaryContentDeletionRecordByCategoryEnumerator(processServices, databaseFilePath);
            // The enumerator is the only service here that receives the database file path.
            processServices.AddService(typeof(ILibraryRecordEnumerator), libraryEnumerator);

            // Create a background deletion process
            IDeletionProcessor processor = new LibraryBinaryContentDeletionProcess(processServices);
            // These handlers feed processedRecordIds; in sharing mode the shared processor keeps
            // them subscribed for its whole lifetime.
            processor.RecordDeletionCompleted += processor_RecordDeletionCompleted;
            processor.RecordDeletionAborted += processor_RecordDeletionAborted;
            processServices.AddService(typeof(IDeletionProcessor), processor);

            return processServices;
        }

        /// <summary>
        /// Run
        /// </summary>
        /// <param name="state"></param>
        private void Run(object state)
        {
            // The cast throws InvalidCastException for a wrong type; the public entry points check
            // the type before any run starts.
            LibraryContentDeletionState deletionState = (LibraryContentDeletionState)state;
            string message = null;

            // Stays null in sharing mode, so the finally block disposes only a container built for
            // this run.
            ServiceContainer serviceContainer = null;
            try
            {
                // Create object for deletion process if necessary
                try
                {
                    message = string.Format("Creating deletion process required services...");
                    this.DisplayMessage(message);
                    deletionState.ProcessStatus = ProcessStatus.BinaryDeletionInitializing;

                    IDeletionProcessor processor = null;
                    HostServiceContext hostServiceContext = this.GetService<HostServiceContext>();
                    if (hostServiceContext != null && hostServiceContext.EnableDeletionProcessorSharing)
                    {
                        // The shared Lazy builds the process services once on first use, and every
                        // later run reuses that processor.
                        processor = hostServiceContext.DeletionProcessorServiceProvider.Value.GetService<IDeletionProcessor>();
                    }
                    else
                    {
                        // Without sharing, a fresh container is built for each run and disposed at
                        // the end.
                        serviceContainer = this.CreateProcessServices(this);
                        processor = serviceContainer.GetService<IDeletionProcessor>();
                    }

                    // A stop requested while the services were being built cancels the run before
                    // the processor starts; the exception maps to the Canceled status below.
                    if (this.stopping)
                    {
                        throw new OperationCanceledException();
                    }

                    // Start deletion
                    message = string.Format("Deleting ElvaRia binary data...");
                    this.DisplayMessage(message);
                    deletionState.ProcessStatus = ProcessStatus.BinaryDeletionInitializing;
                    // Runs on the current thread: the caller's for Delete, a thread-pool thread
                    // for BeginDeletion.
                    processor.Run(state);

                    // Argument {1} is the time and {0} the newline, so the message ends with a
                    // line break.
                    message = string.Format("ElvaRia binary data deletion process completed at {1}.{0}", Environment.NewLine, DateTime.Now.ToString(@"yyyy/MM/dd, HH:mm"));
                    this.DisplayMessage(message);
                    deletionState.ProcessStatus = ProcessStatus.BinaryDeletionCompleted;
                }
                catch (Exception ex)
                {
                    message = string.Format("Error occurred while deleting ElvaRia binary data. Error: {1}.{0}", Environment.NewLine, ex.Message);
                    this.DisplayMessage(message);

                    // Cancellation, whether from the stop check above or thrown by the processor,
                    // ends as Canceled; any other error ends as Failed.
                    if (ex is OperationCanceledException)
                    {
                        deletionState.ProcessStatus = ProcessStatus.BinaryDeletionCanceled;
                    }
                    else
                    {
                        deletionState.ProcessStatus = ProcessStatus.BinaryDeletionFailed;
                    }

                    // Only the synchronous Delete path rethrows; for BeginDeletion the status and
                    // message are the only record of the error.
                    if (this.throwExceptionInRun)
                    {
                        throw;
                    }
                }
            }
            finally
            {
                try
                {
                    if (serviceContainer != null)
                        serviceContainer.Dispose();
                }
                catch { }

                // Cleared on every exit, so a stop aimed at this run does not cancel the next one.
                this.stopping = false;
            }
        }

        // Run only if there are new numbers
        private void RunIfNewNumber(object state)
        {
            IEnumerationManager enumerationManager = this.GetService<IEnumerationManager>();
            // A non-zero count means IDs are still queued, for example from BeginDeletion calls
            // that lost the race for the token while this run held it. A new session is then begun
            // with the same state object, and it returns at once if another caller has taken the
            // token in the meantime.
            if (enumerationManager.NumberCount > 0)
            {
                this.BeginProcedure(state);
            }
        }

        // Store completed process records
        private void processor_RecordDeletionCompleted(object sender, DeletionProcessEventArgs e)
        {
            // Store recordId in a list with max count specified
            int recordId = e.RecordId;
            // Keeps a most-recent-first list capped at MAX_NUMBER_PROCESSED_RECORD. For example,
            // [5,3,8] followed by completion of 3 gives [3,5,8]; when a 33rd distinct ID arrives,
            // the entry at index 32, the oldest, is dropped.
            var synclockObj = this.processedRecordIds;
            lock (synclockObj)
            {
                if (this.processedRecordIds.Contains(recordId))
                {
                    this.processedRecordIds.Remove(recordId);
                }

                this.processedRecordIds.Insert(0, recordId);
                if (this.processedRecordIds.Count > MAX_NUMBER_PROCESSED_RECORD)
                {
                    this.processedRecordIds.RemoveAt(MAX_NUMBER_PROCESSED_RECORD);
                }
            }
        }

        // Store aborted process records
        private void processor_RecordDeletionAborted(object sender, DeletionProcessEventArgs e)
        {
            // Store recordId in a list with max count specified
            int recordId = e.RecordId;
            // Aborted records are tracked exactly like completed ones, so GetProcessedRecordIds
            // does not tell them apart.
            var synclockObj = this.processedRecordIds;
            lock (synclockObj)
            {
                if (this.processedRecordIds.Contains(recordId))
                {
                    this.processedRecordIds.Remove(recordId);
                }

                this.processedRecordIds.Insert(0, recordId);
                if (this.processedRecordIds.Count > MAX_NUMBER_PROCESSED_RECORD)
                {
                    this.processedRecordIds.RemoveAt(MAX_NUMBER_PROCESSED_RECORD);
                }
            }
        }
        #endregion

        #region Members

        public static Guid ILibraryScheduler_ScheduleID = new Guid("{ED09B9A2-61AD-4A8F-8971-66EF34C75B48}");

        // The ID of binary content deleter enumerator
        private const string ENUMERATOR_ID = "{A6183979-7117-4F20-99AE-628A6C44A57D}";

        // The max number of process records for tracking
        private const int MAX_NUMBER_PROCESSED_RECORD = 32;

        // Indicator of object disposed
        private bool disposed;

        // Service provider
        private Lazy<ServiceContainer> services;

        // Binary file directory
        private string binaryDirPath;

        // Library database file.
        private string databaseFilePath;

        /// <summary>
        /// Set through LocalCacheDirPath and passed only to the content validator when process
        /// services are built.
        /// </summary>
        private string localCacheDirPath;

        private string localCacheServerAddress;

        // The indicator of deletion process stopping.
        private bool stopping;

        /// <summary>
        /// True while a Delete session runs, so Run rethrows; false for BeginDeletion sessions.
        /// </summary>
        private bool throwExceptionInRun;

        // The access token for thread safety
        private int processAccessToken;

        /// <summary>
        /// Holds the most recent record ID first and at most MAX_NUMBER_PROCESSED_RECORD entries;
        /// the list itself is the lock object for every access.
        /// </summary>
        private List<int> processedRecordIds;

        // The current deletion state
        private LibraryContentDeletionState currentState;

        // Displayer for output purpose
        private IDisplayer currentDisplayer;
        #endregion
    }
}
