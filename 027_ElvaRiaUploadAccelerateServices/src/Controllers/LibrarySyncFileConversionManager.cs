using ElvaRia.Data.Local;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Accelerate.Services.Extensions;
using ElvaRia.Upload.Accelerate.Services.Models;
using ElvaRia.Upload.Components;
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Threading;

namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
    /// <summary>
    /// A file conversion service manager used for managing library sync files.
    /// </summary>
    /// <remarks>
    /// The manager supports following features:
    /// Interfaces supportted:
    /// disposable
    /// service provider
    /// file distribution service manager
    /// Standard features:
    /// Manage file conversion client
    ///     Supported components:
    ///     1. IClientManager implementation.
    /// Other features
    /// 1. Auto enqueue repostory files for conversion check
    /// </remarks>
    internal class LibrarySyncFileConversionManager : IDisposable, IServiceProvider, IFileDistributionServiceManager
    {
        #region private member variables and types

        /// <summary>
        /// Carries the data stamp read when a search was decided on. Once that search finishes it
        /// becomes lastDataStamp, so a change that arrives during the search still differs and
        /// causes another pass.
        /// </summary>
        private class EnqueueState
        {
            public Guid DataStamp { get; set; }
        }
        
        /// <value>
        /// Value indicates if the manager instance is disposed one. <see cref="Dispose(Boolean)"/> for release service sources.
        /// </value>
        private bool disposed;

        /// <value>
        /// Service container service this manangement instance. <seealso cref="GetService(Type)"/> for getting service objects.
        /// </value>
        private ServiceContainer services;

        /// <value>
        /// Thread access token use to access file list.
        /// </value>
        private int fileListAccessToken;

        /// <value>
        /// File list used to hold the file to be converted client. Expecting the file to be up-to-date as possible when accessing.
        /// Lock operation with <seealso cref="fileListAccessToken"/>.
        /// </value>
        private List<RepositoryFileInfo> fileList;

        /// <value>
        /// Thread access token use to exclusively File list wait process.
        /// </value>
        private int fileEnqueueAccessToken;

        /// <value>
        /// File search options.
        /// </value>
        private FileSearchPara searchPara;

        /// <value>
        /// State object for <see cref="waitObject"/> object pass.
        /// </value>
        private object state;

        /// <value>
        /// Wait object control re-queue repository files.
        /// </value>
        private AutoResetEvent waitObject;

        /// <value>
        /// Wait handle.
        /// </value>
        private System.Threading.RegisteredWaitHandle waitHandle;

        /// <value>
        /// Auto re-enqueue library reposiotry files interval in millisecond.
        /// </value>
        private int autoEnqueueInterval;

        /// <value>
        /// Thread access token use to exclusively access library file data stamp.
        /// </value>
        private int dataStampAccessToken;

        /// <value>
        /// Newly data stamp
        /// </value>
        private Guid currentDataStamp;

        /// <value>
        /// Latest data checking/counting data stamp.
        /// </value>
        private Guid lastDataStamp;

        /// <value>
        /// default task type will be pushed in task client queue.
        /// </value>
        private ClientSyncTaskTypes defaultTaskType;

        #endregion

        #region ctor and dispose

        /// <summary>
        /// Destroys file conversion service manager instance.
        /// </summary>
        /// <seealso cref="Dispose(bool)"/>
        public void Dispose()
        {
            Dispose(true);
            System.GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Diposes <see cref="LibrarySyncFileConversionManager"/> internal resources. 
        /// </summary>
        /// <param name="disposing"><c>True</c> explicit dispose call, otherwise <c>false</c>.</param>
        protected virtual void Dispose(bool disposing)
        {
            // Guards against running cleanup twice. Dispose and the finalizer both come here.
            if (!this.disposed)
            {
                // Unregisters the thread-pool wait before ReleaseAllHandles closes waitObject, so
                // no further callback is scheduled on a closed event.
                try
                {
                    // stop wait handle
                    StopAutoEnqueue();
                }
                catch
                {
                    // avoid exception happens
                }
                // Must run before the container is disposed, because unsubscribing from the data
                // change monitor looks the monitor up through this container.
                try
                {
                    // release all handles
                    ReleaseAllHandles();
                }
                catch
                {
                    // avoid exception happens
                }
                try
                {
                    // release all services
                    // service container implements IDisposable interface
                    // which has already handle dispose issues then nothing needed in side the manager dispose implmentation
                    this.services.Dispose(); 
                }
                catch
                {
                    // prevent throwing the exceptions
                }
                
                // Set even when a step above threw, since each step swallows its own exceptions.
                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Methods

        /// <summary>
        /// Gets service object through this manager.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            return null;
        }

        #endregion

        #region IFileDistributionServiceManager Methods

        /// <summary>
        /// Register client identified by client Id.
        /// </summary>
        /// <param name="clientId">The client Id.</param>
        Guid IFileDistributionServiceManager.RegisterClient(Guid clientId)
        {
            // The client manager is the instance the constructor added to this container.
            IClientManager<LibraryNotificationClient, ClientSyncTask> client = this.GetService<IClientManager<LibraryNotificationClient, ClientSyncTask>>();
            var resultGuid = client.RegisterClient(clientId);
            return resultGuid;
        }

        /// <summary>
        /// Unregister client from the service.
        /// </summary>
        /// <param name="clientId">The client Id.</param>
        void IFileDistributionServiceManager.UnregisterClient(Guid clientId)
        { 
            IClientManager<LibraryNotificationClient, ClientSyncTask> client = this.GetService<IClientManager<LibraryNotificationClient, ClientSyncTask>>();
            client.UnregisterClient(clientId);
        }

        /// <summary>
        /// Gets next file to be processed by specified client.
        /// </summary>
        /// <param name="clientId">The Id of the client who calls the service.</param>
        /// <returns>Repository file which is expected to be 
        /// <list>
        /// <item> <description>to be processed by given client,</description> </item>
        /// <item> <description>can be stored in client upload repository.</description> </item>
        /// </list>
        /// </returns>
        LibraryOnlineFileInfo IFileDistributionServiceManager.GetNextFile(Guid clientId)
        {
            IClientManager<LibraryNotificationClient, ClientSyncTask> client = this.GetService<IClientManager<LibraryNotificationClient, ClientSyncTask>>();
            // An unregistered client is rejected before the file list lock is taken.
            if (!client.IsClientRegistered(clientId))
            {
                throw new Exception("client is not registered with service.");
            }

            try
            {
                // The token is held across both the lookup and the removal, so two clients calling
                // at once are never handed the same queued file. Enqueue adds take the same token.
                ThreadSafeAccessor.AcquireAccess(ref this.fileListAccessToken);

                // Null when the list is empty or every queued file is already held by some client.
                RepositoryFileInfo file = this.GetRepositoryFileFromList(clientId);

                LibraryOnlineFileInfo fileInfo = file == null ? null : file.ConvertToRemoteFileInfoOnline();

                return fileInfo;
            }
            finally
            {
                // Returned in finally, so a throw from the lookup or conversion does not leave the
                // list locked for other clients and the enqueue worker.
                ThreadSafeAccessor.ReturnAccess(ref this.fileListAccessToken);
            }
        }

        /// <summary>
        /// Retrieve file search progress information.
        /// </summary>
        /// <returns></returns>
        FileSearchProgress IFileDistributionServiceManager.GetFileSearchProgress(Guid clientId)
        {
            IClientManager<LibraryNotificationClient, ClientSyncTask> client = this.GetService<IClientManager<LibraryNotificationClient, ClientSyncTask>>();
            if (!client.IsClientRegistered(clientId))
            {
                throw new Exception("client is not registered with service.");
            }

            // Progress is one shared object, not per client. The client id is used only for the
            // registration check.
            FileSearchProgress progress = this.GetSyncFileSearchProgress();
            return progress;
        }

        #endregion

        #region private helpers

        /// <summary>
        /// Initializes <see cref="LibrarySyncFileConversionManager"/> with service provider passed in.
        /// </summary>
        /// <param name="parentProvider">Parent service provider.</param>
        public LibrarySyncFileConversionManager(IServiceProvider parentProvider)
        {
            // service initialization

            // file conversion service manager
            this.services = new ServiceContainer(parentProvider);

            // library repository client manager
            IClientManager<LibraryNotificationClient, ClientSyncTask> client = new ThreadSafeLibraryNotificationClientManager(this);
            // Registered here so every later GetService call for the client manager finds this
            // instance. Other lookups fall through to the parent provider.
            this.services.AddService(typeof(IClientManager<LibraryNotificationClient, ClientSyncTask>), client);

            // access file list
            this.fileListAccessToken = 0;
            this.fileList = new List<RepositoryFileInfo>();
            this.fileEnqueueAccessToken = 0;

            // file searching options
            this.searchPara = new FileSearchPara();

            // registers data change monitor
            var monitor = this.GetService<IDataChangeMonitor>();
            // Without a monitor the data stamp never changes after the first search completes, so
            // the timer finds matching stamps and no further search runs.
            if (monitor != null)
            {
                monitor.DataChanged += new EventHandler<DataChangedEventArgs>(dataChangeMonitor_DataChanged);
            }

            // wait handle for library install dir monitor event waiting
            this.state = new object();
            this.waitObject = new AutoResetEvent(false);
            // 300000 ms = 5 minutes. The callback also runs on this timeout when nothing signals
            // waitObject.
            this.autoEnqueueInterval = 300000; // 5 mins
            
            this.dataStampAccessToken = 0;
            this.currentDataStamp = Guid.NewGuid();
            // Differs from currentDataStamp, so the first callback sees a change and starts the
            // initial search. StartAutoEnqueue comes last because its Set runs the callback on a
            // pool thread at once, and every field it reads must already be set.
            this.lastDataStamp = Guid.Empty; // indicating the the enqueue have not performed yet.

            // default task type being assigned to newly enqueued file
            this.defaultTaskType = ClientSyncTaskTypes.Conversion;

            // final initialization
            this.StartAutoEnqueue();
        }

        /// <summary>
        /// Destruct <see cref="LibrarySyncFileConversionManager"/> instance. 
        /// This is indispensible since the component or any of its parents
        /// cannot find nor release the objects if the instance does not hold
        /// proper object handles.
        /// </summary>
        ~LibrarySyncFileConversionManager()
        {
            // Only reached when Dispose was not called, because Dispose suppresses finalization.
            Dispose(false);
        }


        /// <summary>
        /// Gets top repository file in the file list and removes it from the list.
        /// </summary>
        /// <param name="clientId"></param>
        /// <returns>The repository file information class <see cref="RepositoryFileInfo"/></returns>
        private RepositoryFileInfo GetRepositoryFileFromList(Guid clientId)
        {
            IClientManager<LibraryNotificationClient, ClientSyncTask> client = this.GetService<IClientManager<LibraryNotificationClient, ClientSyncTask>>();
            // Count is read once. The loop returns right after its single RemoveAt, so the index
            // never runs past the shrunk list. Callers must hold fileListAccessToken.
            for (int i = this.fileList.Count, j = 0; j < i; ++j)
            {
                RepositoryFileInfo file = this.fileList[j];

                // A file counts as taken when some client already holds a task with the same
                // checksum, location and task type.
                var task = new ClientSyncTask()
                {
                    DataStamp = file.Checksum,
                    Location = file.Location,
                    TaskType = this.defaultTaskType,
                };
                Guid guid = client.GetTaskClient(task);

                // Guid.Empty means no client holds this task. Files that are held stay queued and
                // are skipped, not removed.
                if (guid == Guid.Empty)
                {
                    // Removed before being assigned, under the caller's lock, so no other caller
                    // can pick the same entry.
                    this.fileList.RemoveAt(j);

                    client.SetClientTask(clientId, task);

                    return file;
                }
            }

            return null;
        }

        /// <summary>
        /// Gets sync file search progress information.
        /// </summary>
        private FileSearchProgress GetSyncFileSearchProgress()
        {
            // Returns the same FileSearchProgress object that EnqueueRepositoryFiles attaches to
            // the search options, so it reflects the running search.
            FileSearchProgress progress = this.GetService<FileSearchProgress>();
            return progress;
        }

        /// <summary>
        /// Starts auto enqueue operation for repository. 
        /// </summary>
        private void StartAutoEnqueue()
        {
            // executeOnlyOnce is false. The callback runs every time waitObject is signalled, and
            // again after each autoEnqueueInterval that passes without a signal.
            this.waitHandle = ThreadPool.RegisterWaitForSingleObject(this.waitObject, AutoEnqueueRepositoryFiles, this.state, this.autoEnqueueInterval, false);
            // Signals once so the first check runs now rather than after the first 5-minute
            // timeout.
            this.waitObject.Set();
        }

        /// <summary>
        /// Stop auto enqueue operation for repositor.
        /// </summary>
        private void StopAutoEnqueue()
        {
            if (this.waitHandle != null)
            {
                this.waitHandle.Unregister(null);
                // Cleared so a second stop does nothing.
                this.waitHandle = null;
            }
        }

        /// <summary>
        /// Auto enqueue new file for furture process.
        /// </summary>
        private void AutoEnqueueRepositoryFiles(object state, bool timeout)
        {
            // Zero timeout: if a check or a search already holds the token, this call returns at
            // once instead of waiting behind it.
            bool acquired = ThreadSafeAccessor.AcquireAccess(ref this.fileEnqueueAccessToken, 0);
            if (!acquired)
            {
                return; // running
            }

            bool doEnqueue = false;
                
            try
            {
                bool sameDataStamp = false;

                // Read under the data stamp token because the DataChanged handler writes
                // currentDataStamp from another thread.
                ThreadSafeAccessor.AccessExclusively(ref this.dataStampAccessToken, () =>
                {
                    if (this.currentDataStamp == this.lastDataStamp)
                    {
                        sameDataStamp = true;
                    }
                });

                if (!sameDataStamp) // only re-queue data again if data stamp changes
                {
                    try
                    {
                        ThreadSafeAccessor.AcquireAccess(ref this.fileListAccessToken);

                        // re-enqueue only when the queue is empty
                        if (this.fileList.Count <= 0) 
                        {
                            // When the list is not empty, lastDataStamp stays old, so a later tick
                            // repeats this check until the list has drained.
                            doEnqueue = true;
                        }
                    }
                    finally
                    {
                        ThreadSafeAccessor.ReturnAccess(ref this.fileListAccessToken);
                    }
                }
            }
            catch (Exception ex)
            {
                ILogWriter logWriter = this.GetService<ILogWriter>();
                logWriter.WriteError(ex, "Error occurred while auto starting enqueue files.", "{14804182-E1BC-4761-B1E6-020624249B2E}");
            }
            finally
            {
                // Released before the work item is queued, because EnqueueRepositoryFiles must
                // acquire the same token and would otherwise return without searching.
                ThreadSafeAccessor.ReturnAccess(ref this.fileEnqueueAccessToken);
            }

            // If another callback grabs the token first, the work item returns without searching.
            // The stamps still differ, so a later signal or tick retries.
            if (doEnqueue)
            {
                var enqueueState = new EnqueueState { DataStamp = this.currentDataStamp };
                ThreadPool.QueueUserWorkItem(EnqueueRepositoryFiles, enqueueState);
            }
        }

        /// <summary>
        /// Enqueue repository files.
        /// </summary>
        private void EnqueueRepositoryFiles(object state)
        {
            // Same token as the check, so at most one search runs, and callbacks arriving during
            // it return at once.
            bool acquired = ThreadSafeAccessor.AcquireAccess(ref this.fileEnqueueAccessToken, 0);
            if (!acquired)
            {
                return; // running
            }

            try
            {
                EnqueueState stampState = (EnqueueState)state;

                FileSearchProgress progress = this.GetService<FileSearchProgress>();
                IFileSearcher searcher = this.GetService<IFileSearcher>();

                // file searcher options
                FileSearchPara para = this.searchPara;
                // searchPara is one shared instance, and progress is attached to it on every run.
                para.ProgressInfo = progress;

                foreach (RepositoryFileInfo item in searcher.GetFiles(para))
                {
                    try
                    {
                        // Locked per item rather than around the whole loop, so GetNextFile is
                        // held off only for each single Add.
                        ThreadSafeAccessor.AcquireAccess(ref this.fileListAccessToken);

                        this.fileList.Add(item);
                    }
                    finally
                    {
                        ThreadSafeAccessor.ReturnAccess(ref this.fileListAccessToken);
                    }
                }

                // Reached only when the whole search succeeded. After a failure the stamp stays
                // old, so the search is repeated once the list is empty.
                this.lastDataStamp = stampState.DataStamp;
            }
            catch (Exception ex)
            {
                ILogWriter logWriter = this.GetService<ILogWriter>();
                logWriter.WriteError(ex, "Error occurred while queuing files.", "{00088A0E-1562-4DEB-B0F8-405CF1D79ACF}");
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref this.fileEnqueueAccessToken);
            }

            try
            {
                // Signalled after the token is free, so the callback checks again right away. If
                // the data changed during the search another pass starts; otherwise the stamps
                // match and nothing happens.
                waitObject.Set(); //release file release waiting
            }
            catch (Exception ex)
            {
                ILogWriter logWriter = this.GetService<ILogWriter>();
                logWriter.WriteError(ex, "Error occurred while restarting enqueue after finish.", "{482FB2E3-DF41-4644-BB9C-C027081C7AD8}");
            }
        }

        /// <summary>
        /// Releases all handles which getting from the object.
        /// </summary>
        private void ReleaseAllHandles()
        {
            // the wait object
            if (this.waitObject != null)
            {
                // Nulled so a repeated release skips the close.
                this.waitObject.Close();
                this.waitObject = null;
            }

            // data change monitor
            var monitor = this.GetService<IDataChangeMonitor>();
            if (monitor != null)
            {
                // A new delegate for the same instance method compares equal, so this removes the
                // handler added in the constructor.
                monitor.DataChanged -= new EventHandler<DataChangedEventArgs>(dataChangeMonitor_DataChanged);
            }
        }


        /// <summary>
        /// This method should not take long to execute. It will be best if it obtains a lock , set the new checksum and release the lock.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="ElvaRia.Data.Local.DataChangedEventArgs"/> instance containing the event data.</param>
        private void dataChangeMonitor_DataChanged(object sender, DataChangedEventArgs e)
        {
            try
            {
                // Only the assignment sits under the lock, so the monitor's thread is held as
                // briefly as possible.
                ThreadSafeAccessor.AccessExclusively(ref this.dataStampAccessToken, () => {
                    this.currentDataStamp = e.DataStamp;
                });

                // Wakes the callback now instead of waiting for the next 5-minute timeout.
                this.waitObject.Set();
            }
            catch (Exception ex)
            {
                ILogWriter logWriter = this.GetService<ILogWriter>();
                // Logged and not rethrown, so a failure here does not reach the code raising the
                // event.
                logWriter.WriteError(ex, null, "{9D1D28E4-42F1-4F28-8F12-A12C43A125B4}");
            }
        }
        #endregion
    }
}
