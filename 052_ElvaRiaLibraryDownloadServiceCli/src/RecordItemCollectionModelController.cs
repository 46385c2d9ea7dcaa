/*
 * Polls the download service on a thread-pool timer and keeps one RecordItemCollection in step
 * with the records it returns, matching items by a key built from product type and remote id.
 * GetModel creates the collection and starts the timer. Each tick first reads a process-wide
 * health status set through SetServiceHealthStatus; a problem status raises
 * CommunicationErrorOccurred once per change instead of polling. Otherwise the tick fetches new
 * records, adds, refreshes or removes items, and raises CommunicationRestored,
 * ContentDownloadCompleted or RecordItemStatusChanged. These events are static, and their handlers
 * run on thread-pool threads.
 */
namespace ElvaRia.Library.DownloadService.Client
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.ServiceModel;
    using System.Threading;
    using ElvaRia.Library.DownloadService.Client.Controllers;
    using ElvaRia.Upload.Components;

    /// <summary>
    /// Carries the text shown to the user and a code: the health status value, or -3 when the
    /// service endpoint is not found.
    /// </summary>
    public class CommunicationEventArgs : EventArgs
    {
        public string Message { get; set; }
        public int ErrorCode { get; set; }

        public CommunicationEventArgs(string message, int errorCode)
        {
            this.Message = message;
            this.ErrorCode = errorCode;
        }
    }

    /// <summary>
    /// Record item collection model controller.
    /// </summary>
    /// <remarks>
    /// This class allow only 1 instance.
    /// </remarks>
    /// <threadsafety static="true" instance="false"/>
    public sealed class RecordItemCollectionModelController : IDisposable, IServiceProvider
    {
        /// <summary>
        /// Content download completed event.
        /// </summary>
        public static event EventHandler ContentDownloadCompleted;
        /// <summary>
        /// Record status changed event.
        /// </summary>
        /// <remarks>
        /// This event will be raised when record download progress is updated.
        /// </remarks>
        public static event EventHandler RecordItemStatusChanged;
        /// <summary>
        /// Communication error occurred event.
        /// </summary>
        public static event CommunicationEventHandler CommunicationErrorOccurred;
        /// <summary>
        /// Communication restored event.
        /// </summary>
        public static event EventHandler CommunicationRestored;

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposed flag makes repeat calls do nothing. Setting stopping first makes a running
        /// callback return at its next check and ends any Wait loop within one two-second step.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                // to stop the background code
                this.stopping = true;

                try
                {
                    if (this.waitHandle != null)
                    {
                        // Unregister with null signals nothing on completion and doesn't wait for
                        // a callback that is already running; that callback sees stopping instead.
                        this.waitHandle.Unregister(null);
                        this.waitHandle = null;
                    }
                }
                catch { }
                try
                {
                    if (this.waitObject != null)
                    {
                        this.waitObject.Close();
                        this.waitObject = null;
                    }
                }
                catch { }

                try
                {
                    // Each step has its own empty catch, so one failure doesn't skip the rest, and
                    // disposed is always set at the end.
                    this.services.Dispose();
                }
                catch { }

                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Members

        /// <summary>
        /// Serves the typed lookups the callback makes through this instance: the private container
        /// is checked first, then its parent provider.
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

        /// <summary>
        /// Gets or sets update interval in milliseconds.
        /// </summary>
        public int UpdateInterval { get; set; }

        /// <summary>
        /// Only prepares state; no timer runs until GetModel is first called.
        /// </summary>
        public RecordItemCollectionModelController(IServiceProvider parentProvider)
        {
            this.services =
                new System.ComponentModel.Design.ServiceContainer(parentProvider);

            this.stopping = false;
            this.accessLock = new object();
            this.updatingItems = 0;
            this.state = new object();
            // Read from settings once here. The timer takes UpdateInterval when GetModel starts
            // it, so changes made after that have no effect.
            this.UpdateInterval = Properties.Settings.Default.UpdateIntervalMilliSecond;
        }

        /// <summary>
        /// Destructor.
        /// </summary>
        ~RecordItemCollectionModelController()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// The first call creates the collection, typed as GroupedNewRecordCollection, and
        /// registers the repeating wait; later calls return the same instance.
        /// </summary>
        public RecordItemCollection GetModel()
        {
            if (this.itemCollection == null)
            {
                this.itemCollection = new RecordItemCollection()
                {
                    ItemType = RecordItemCollectionTypes.GroupedNewRecordCollection,
                };

                // Nothing in this class sets the event. With executeOnlyOnce false, the callback
                // therefore runs on each UpdateInterval timeout on a thread-pool thread until the
                // wait is unregistered.
                this.waitObject = new AutoResetEvent(false);
                // ref: http://msdn.microsoft.com/en-us/library/2e08f6yc.aspx
                this.waitHandle = ThreadPool.RegisterWaitForSingleObject(this.waitObject,
                    IRecordManager_WaitOrTimerCallback, this.state, UpdateInterval, false);
            }

            return this.itemCollection;
        }

        /// <summary>
        /// Callers touching Items should lock this object; the callback holds the same lock while
        /// it searches, adds or removes items.
        /// </summary>
        public object GetAccessLock()
        {
            return this.accessLock;
        }

        /// <summary>
        /// Shared by every instance; the first call ends the initial undefined state, in which each
        /// tick returns at once.
        /// </summary>
        public static void SetServiceHealthStatus(int healthStatus)
        {
            lock (_locker)
            {
                _serviceHealthStatus = healthStatus;
            }
        }

        private static int GetServiceHealthStatus()
        {
            int healthStatus = 0;

            lock (_locker)
            {
                healthStatus = _serviceHealthStatus;
            }

            return healthStatus;
        }

        #region Members

        /// <summary>
        /// Periodical update of record status.
        /// </summary>
        /// <param name="state"></param>
        /// <param name="timeout"></param>
        private void IRecordManager_WaitOrTimerCallback(object state, bool timeout)
        {
            // Checked first so that ticks firing after Dispose has begun do nothing.
            if (this.stopping)
            {
                return;
            }

            // Atomically claims the updating flag. A tick that arrives while an earlier one still
            // runs, for example during the one-minute Wait, returns at once instead of
            // overlapping.
            if (Interlocked.CompareExchange(ref this.updatingItems, 1, 0) != 0)
            {
                return;
            }

            try
            {
                // Positive values are fault bit flags, and -4 and -2 are special states; zero and
                // other negative values fall through to polling.
                int healthStatus = GetServiceHealthStatus();
                // ElvaRia.Publisher.Service.HealthStatus.Undefined = -4
                if (healthStatus == -4)
                {
                    return;
                }
                // ElvaRia.Publisher.Service.HealthStatus.LibraryCanNotBeReachedByPtsAndEndUser = -2
                if (healthStatus == -2)
                {
                    // _lastUpdatedHealthStatus suppresses repeats: the event fires when this
                    // status first appears and again only after the status has changed.
                    if (_lastUpdatedHealthStatus != healthStatus)
                    {
                        _communicationError = true;
                        CommunicationEventArgs e = new CommunicationEventArgs("A communication error occurred. Please make sure the Publisher service is up and running and the communication port 9053 is unblocked in Windows Firewall.", healthStatus);
                        CommunicationErrorOccurred?.Invoke(this, e);

                        _lastUpdatedHealthStatus = healthStatus;
                    }

                    return;
                }

                // ElvaRia.Publisher.Service.HealthStatus
                if (healthStatus > 0)
                {
                    #region Display error message

                    // Fallback text for a positive status with none of the tested bits set, such
                    // as 128.
                    string message = "Unspecified Error!";

                    // Bits are tested in a fixed priority, and only the first match supplies the
                    // message; for example, status 9 has bits 1 and 8 and gets the data path text.
                    if ((healthStatus & 1/*Folder_Access_Denied*/) > 0)
                    {
                        message = string.Format("Folder or file I/O permission error occurred in Publisher service.{0}Please make sure the Publisher service has sufficient permission to access the data path and then restart the Publisher service.", Environment.NewLine);
                    }
                    else if ((healthStatus & 2/*LocalFile_Access_Denied*/) > 0)
                    {
                        message = string.Format("Folder or file I/O permission error occurred in Publisher service.{0}Please make sure the Publisher service has sufficient permission to access the local cache path and then restart the Publisher service.", Environment.NewLine);
                    }
                    else if ((healthStatus & 4/*Database_Operate_Denied*/) > 0)
                    {
                        message = string.Format("Folder or file I/O permission error occurred in Publisher service.{0}Please make sure the Publisher service has sufficient permission to access the database path and then restart the Publisher service.", Environment.NewLine);
                    }
                    else if ((healthStatus & 16/*CvLibs_Communication_Error*/) > 0)
                    {
                        message = string.Format("A communication error with ElvaRia Online occurred in Publisher service.{0}Please make sure the Publisher service has correct proxy settings to allow its access to the Internet and then restart the Publisher service. Contact ElvaRia support if the problem persists.", Environment.NewLine);
                    }
                    else if ((healthStatus & 64/*PushTo_Communication_Error*/) > 0)
                    {
                        message = string.Format("A communication error with Push-To service occurred in Publisher service.{0}Please make sure the Publisher service is able to access the Internet and press F5 to retry. Contact ElvaRia support if the problem persists.", Environment.NewLine);
                    }
                    else if ((healthStatus & 8/*Internet_Connect_Fail*/) > 0)
                    {
                        message = string.Format("An Internet connectivity error occurred in Publisher service.{0}Please make sure the Publisher service has correct proxy settings to allow its access to the Internet.", Environment.NewLine);
                    }
                    else if ((healthStatus & 32/*MediaStore_Communication_Error*/) > 0)
                    {
                        message = string.Format("A communication error with ElvaRia MediaStore service occurred in Publisher service.{0}Please make sure the Publisher service is able to access the Internet and press F5 to retry. Contact ElvaRia support if the problem persists.", Environment.NewLine);
                    }

                    #endregion

                    // The event carries the full status value, so a handler can inspect every set
                    // bit, not just the one chosen for the message.
                    if (_lastUpdatedHealthStatus != healthStatus)
                    {
                        _communicationError = true;
                        CommunicationEventArgs e = new CommunicationEventArgs(message, healthStatus);
                        CommunicationErrorOccurred?.Invoke(this, e);

                        _lastUpdatedHealthStatus = healthStatus;
                    }

                    return;
                }

                // A usable status resets the stored value, so a later fault with the same code as
                // an earlier one is reported again.
                _lastUpdatedHealthStatus = healthStatus;

                IRecordManager client = this.GetService<IRecordManager>();
                IRecordProgressManager progressManager = this.GetService<IRecordProgressManager>();

                // An unreachable endpoint here jumps to the EndpointNotFoundException handler
                // below. The result is enumerated again in the removal pass.
                IEnumerable<RecordContent> newArray = client.GetNewRecords();
                RecordItemCollection collections = this.itemCollection;

                // Ge model controller
                RecordItemModelController modelController = this.GetService<RecordItemModelController>();

                // Reached only after GetNewRecords succeeded, so restoration is announced once
                // after any earlier error; the event's arguments are null.
                if (_communicationError)
                {
                    _communicationError = false;

                    CommunicationRestored?.Invoke(this, null);
                }

                // update record
                foreach (RecordContent record in newArray)
                {
                    RecordItem recordItem = null;
                    // Items match on this key, not on object reference, because each poll brings
                    // fresh RecordContent instances.
                    string key = record.GetKey();

                    lock (this.accessLock)
                    {
                        // Searching and adding under accessLock keeps callers that hold
                        // GetAccessLock from seeing the list mid-change.
                        recordItem = collections.Items.FirstOrDefault(i => i.RecordContent.GetKey() == key);
                        if (recordItem == null)
                        {
                            // Create new record item
                            recordItem = modelController.CreateNewRecordItem(record);
                            // A null from CreateNewRecordItem skips the record without changing
                            // its status.
                            if (recordItem != null)
                            {
                                bool isExists = true;
                                // Checks the new item's RemoteId by product type. Archived
                                // sessions and uploaded files need any non-empty id, presentations
                                // need an unsigned integer above zero, and any other type is
                                // rejected.
                                switch ((ProductTypes)record.ProductType)
                                {
                                    case ProductTypes.ArchivedSessions:
                                        try
                                        {
                                            if (string.IsNullOrEmpty(recordItem.RemoteId))
                                            {
                                                isExists = false;
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            isExists = false;
                                        }
                                        break;
                                    case ProductTypes.Presentation:
                                        try
                                        {
                                            UInt64 intId;
                                            // Example: "1234" passes, while "0", "-5" and "abc"
                                            // fail; the last two fail because they don't parse as
                                            // UInt64.
                                            if (UInt64.TryParse(recordItem.RemoteId, out intId))
                                            {
                                                if (intId <= 0)
                                                {
                                                    isExists = false;
                                                }
                                            }
                                            else
                                            {
                                                isExists = false;
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            isExists = false;
                                        }
                                        break;
                                    case ProductTypes.UploadedFiles:
                                        try
                                        {
                                            if (string.IsNullOrEmpty(recordItem.RemoteId))
                                            {
                                                isExists = false;
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            isExists = false;
                                        }
                                        break;
                                    default: 
                                        isExists = false;
                                        break;
                                }
                                // A rejected record gets a status text and stays out of the list,
                                // so it goes through this check again on the next poll if the
                                // service still returns it.
                                if (!isExists)
                                {
                                    record.Status = "Content does not exist";
                                }
                                else
                                {
                                    collections.Items.Add(recordItem); 
                                }
                            }
                        }
                        else
                        {
                            // Update the existing record item.
                            recordItem.RecordContent = record;
                            if (record.IsDownloading)
                            {
                                recordItem.RecordContent.IsDownloading = record.IsDownloading;
                            }
                            // Besides the record, the item takes the latest requester message and
                            // transaction count; Transactions must not be null here.
                            recordItem.RequesterMessage = record.Message;
                            recordItem.TotalRequest = record.Transactions.Count;
                        }
                    }
                }

                // remove item that is not available in latest record.
                RecordItem[] currentItems = collections.Items.ToArray();
                // Iterates a snapshot taken by ToArray, so items can be removed from the live list
                // during the loop.
                foreach (RecordItem reccordItem in currentItems)
                {
                    string key = reccordItem.RecordContent.GetKey();

                    // An item whose key is missing from this poll's records is dropped: its
                    // progress monitoring ends, it leaves the list, and its final status decides
                    // whether completion is announced.
                    if (newArray.FirstOrDefault(r => r.GetKey() == key) == null)
                    {
                        // record not found, remove record item.
                        progressManager.EndMonitorProgress(reccordItem.RecordContent);

                        lock (this.accessLock)
                        {
                            collections.Items.Remove(reccordItem);
                        }

                        ProcessStatus completedProcessingStatus = reccordItem.RecordProcessProgress.Status;
                        
                        // Completion needs None_Error plus All_Downloaded or All_Deployed; an item
                        // whose status lacks None_Error is removed without an event.
                        if (((completedProcessingStatus & ProcessStatus.All_Downloaded) > 0 && (completedProcessingStatus & ProcessStatus.None_Error) > 0) ||
                            ((completedProcessingStatus & ProcessStatus.All_Deployed) > 0 && (completedProcessingStatus & ProcessStatus.None_Error) > 0))
                        {
                            // The event is a plain EventHandler, so handlers cast the arguments to
                            // ContentCompleteEventArgs to read RecordDetails.
                            ContentDownloadCompleted?.Invoke(this, new ContentCompleteEventArgs()
                            {
                                RecordDetails = reccordItem.RecordContent
                            });
                        }
                    }
                    else if (reccordItem.RecordContent.IsDownloading && !progressManager.IsProgressMonitored(reccordItem.RecordContent))
                    {
                        // A record that is still listed and marked downloading but not yet
                        // monitored asks subscribers to show progress; this repeats on every tick
                        // until IsProgressMonitored returns true.
                        RecordItemStatusChanged?.Invoke(this, new RecordStatusChangedEventArgs() 
                        {
                            RecordDetails = reccordItem.RecordContent,
                            ShowDownloadProgress = true,
                        });
                    }
                }
            }
            catch (EndpointNotFoundException ex)
            {
                // Sets the error flag so the next successful poll raises CommunicationRestored;
                // unlike health faults, this is reported on every failed tick.
                _communicationError = true;
                CommunicationEventArgs e = new CommunicationEventArgs("A communication error occurred. Please make sure the Publisher service is up and running and the communication port 9064 is unblocked in Windows Firewall.", -3);
                CommunicationEventHandler handler = CommunicationErrorOccurred;
                if (handler != null)
                {
                    handler(this, e);
                }

                this.GetService<IWriter>().Write(ex,
                    "Unable to connect to download service in library server.", "{E8C2EFF3-05F1-4567-B69C-7CB56E3F2E2B}");

                // Blocks this callback in two-second sleeps. The updating flag stays claimed, so
                // other ticks skip until this returns or Dispose sets stopping.
                this.Wait(60000); // NOTE: We cannot connect to componennt host yet, give it one minute to wake up.
            }
            catch (Exception ex)
            {
                // Any other failure, including one thrown by an event handler, is logged, and the
                // next tick tries again.
                this.GetService<IWriter>().Write(ex, null, "{29867603-A5F3-4EBF-892C-CD90C79AC02D}");
            }
            finally
            {
                // Released in finally so that an early return or an exception never leaves polling
                // blocked.
                Interlocked.Exchange(ref this.updatingItems, 0);
            }
        }

        /// <summary>
        /// Sleeps in 2000 ms steps until the total exceeds the limit or stopping is set; for 60000,
        /// the loop breaks after the 31st sleep, about 62 seconds.
        /// </summary>
        private void Wait(int milliseconds)
        { 
            int totalWaitTime = 0;
            int defaultWaitTime = 2000;

            while (!this.stopping) 
            {
                Thread.Sleep(defaultWaitTime);

                totalWaitTime += defaultWaitTime;
                if (totalWaitTime > milliseconds)
                {
                    break;
                }
            }
        }
        #endregion

        #region Private fields

        private bool disposed;
        private System.ComponentModel.Design.ServiceContainer services;
        private object accessLock;
        private RecordItemCollection itemCollection;

        /// <summary>
        /// Stopping flag
        /// </summary>
        private bool stopping;
        /// <summary>
        /// Prevent concurrent with updates flag.
        /// </summary>
        private int updatingItems;
        /// <summary>
        /// State Object to be passed to the Timer Runner
        /// </summary>
        private Object state;

        /// <summary>
        /// Static and shared by all instances. It starts at -4, the undefined state, so polling
        /// waits for the first SetServiceHealthStatus call.
        /// </summary>
        private static int _serviceHealthStatus = -4;
        private static object _locker = new object();

        /// <summary>
        /// Allow access of the periodical runner
        /// </summary>
        private AutoResetEvent waitObject;
        /// <summary>
        /// Handler for the Thread Task Pool
        /// </summary>
        private RegisteredWaitHandle waitHandle;

        /// <summary>
        /// Per instance: records whether an error has been reported since the last successful poll.
        /// </summary>
        private bool _communicationError = false;
        /// <summary>
        /// Last health status acted on; it starts at 0, so the first fault status is always
        /// reported.
        /// </summary>
        private int _lastUpdatedHealthStatus = 0;

        #endregion
    }
}
