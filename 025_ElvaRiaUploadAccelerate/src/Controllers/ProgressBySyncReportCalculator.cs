/*
 * Produces progress events by polling a count of completed sync reports on a thread-pool wait,
 * woken early by file-search notifications. Switching RaiseEvent on registers
 * WaitForReportMonitorCallbackOrTimeout to run every CheckIntervalMillisecond or whenever
 * waitObject is signalled. It also subscribes to the FileSearchProgress, so that state and result
 * changes send that signal. Each run compares the number of completed records with the last number
 * sent and raises an event only when it differs. One token guards the flag and handler list, a
 * second serialises callback runs, and Dispose stops the wait and subscription before disposing
 * the container.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;
using System.Threading;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Accelerate.DataContracts;

namespace ElvaRia.Upload.Accelerate.Controllers
{
    internal  class ProgressBySyncReportCalculator :IDisposable, IServiceProvider,IProgressCalculator
    {
        private bool disposed;
        private ServiceContainer services;
        /// <summary>
        /// Token for raiseEvent and handler, taken through ThreadSafeAccessor by the property and
        /// event accessors.
        /// </summary>
        private int eventModificationToken;
        /// <summary>
        /// Separate token held by the wait callback for its whole run. A run that cannot obtain it
        /// within accessTokenTimeout skips instead of overlapping another.
        /// </summary>
        private int eventRaiseToken;
        /// <summary>
        /// Milliseconds a callback waits for eventRaiseToken. The constructor sets it to 1000.
        /// </summary>
        private int accessTokenTimeout;
        private bool raiseEvent;
        private EventHandler<ProgressEventArgs> handler;

        private RegisteredWaitHandle waitHandle;
        /// <summary>
        /// Signalled by search notifications to wake the registered wait early. Because it is
        /// auto-reset, each signal releases one callback run.
        /// </summary>
        private AutoResetEvent waitObject;
        private object state;

        /// <summary>
        /// Last completed count that was sent. Starting at -1 makes the first ready run send an
        /// event even when the count is 0.
        /// </summary>
        private int lastNumber;

        private FileSearchProgress registeredSearchProgress;

        #region IDisposable 成员

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                // The wait and the search subscription are stopped before the container they
                // resolve services from is disposed. Each step has its own try, so one failing
                // does not skip the other.
                try
                {
                    StopRaisingEvent();
                }
                catch
                {
                }
                try
                {
                    services.Dispose();
                }
                catch
                {
                }
                disposed = true;
            }
        }

        #endregion

        #region IServiceProvider 成员

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        #endregion

        #region IProgressCalculator 成员

        bool IProgressCalculator.RaiseEvent
        {
            get
            {
                try
                {
                    ThreadSafeAccessor.AcquireAccess(ref this.eventModificationToken);

                    return this.raiseEvent;
                }
                finally
                {
                    ThreadSafeAccessor.ReturnAccess(ref this.eventModificationToken);
                }
            }
            set
            {
                try
                {
                    ThreadSafeAccessor.AcquireAccess(ref this.eventModificationToken);
                    // Only a real change of the flag registers or unregisters, so setting true
                    // twice does not register a second wait. Start and Stop run while the token is
                    // held.
                    if (this.raiseEvent != value)
                    {
                        this.raiseEvent = value;
                        if (this.raiseEvent)
                        {
                            StartRaisingEvent();
                        }
                        else
                        {
                            StopRaisingEvent();
                        }
                    }
                }
                finally
                {
                    ThreadSafeAccessor.ReturnAccess(ref this.eventModificationToken);
                }
            }
        }

        event EventHandler<ProgressEventArgs> IProgressCalculator.ProcessProgressed
        {
            add
            {
                try
                {
                    ThreadSafeAccessor.AcquireAccess(ref this.eventModificationToken);
                    this.handler += value;
                }
                finally
                {
                    ThreadSafeAccessor.ReturnAccess(ref this.eventModificationToken);
                }
            }
            remove
            {
                try
                {
                    ThreadSafeAccessor.AcquireAccess(ref this.eventModificationToken);
                    this.handler -= value;
                }
                finally
                {
                    ThreadSafeAccessor.ReturnAccess(ref this.eventModificationToken);
                }
            }
        }

        #endregion

        /// <summary>
        /// Read only when StartRaisingEvent registers the wait, so a change takes effect the next
        /// time RaiseEvent is switched on.
        /// </summary>
        public int CheckIntervalMillisecond { get; set; }

        public ProgressBySyncReportCalculator(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.raiseEvent = false;
            this.eventModificationToken = 0;
            this.eventRaiseToken = 0;
            this.accessTokenTimeout = 1000;
            this.state = new object();
            this.waitObject = new AutoResetEvent(false);
            this.lastNumber = -1;

            this.CheckIntervalMillisecond = 10000;//10 sec.
        }

        ~ProgressBySyncReportCalculator()
        {
            Dispose(false);
        }

        private void StartRaisingEvent()
        {
            // executeOnlyOnce is false, so the callback repeats on every timeout and every signal
            // until the handle is unregistered.
            this.waitHandle = ThreadPool.RegisterWaitForSingleObject(this.waitObject, WaitForReportMonitorCallbackOrTimeout, this.state, this.CheckIntervalMillisecond, false);
            RegisterFileSearchProgress();
        }

        private void StopRaisingEvent()
        {
            UnregisterFileSearchProgress();

            if (this.waitHandle != null)
            {
#pragma warning disable 612,618
                // Passing null asks for no notification when unregistering completes. A callback
                // already running is not waited for.
                this.waitHandle.Unregister(null);
#pragma warning restore 612,618
                this.waitHandle = null;
            }
        }

        private void OnProcessProgressed(ProgressEventArgs args)
        {
            if (this.raiseEvent)
            {
                if (this.handler != null)
                {
                    this.handler(this, args);
                }
            }
        }

        private void ReleaseAllHandles()
        {
            if (this.waitObject != null)
            {
                this.waitObject.Close();
                this.waitObject = null;
            }
        }

        private void WaitForReportMonitorCallbackOrTimeout(Object callbackState, Boolean timeout)
        {
            // A run that cannot get the token within accessTokenTimeout returns at once, and the
            // next timeout or signal tries again.
            bool acquired = ThreadSafeAccessor.AcquireAccess(ref this.eventRaiseToken, this.accessTokenTimeout);
            if (!acquired)
            {
                return;
            }
            try
            {

                //if do not need to raise event, then return
                if (!IsReadyToRaiseEvent())
                {
                    return;
                }

                //get number of completed records.
                ISyncReportManager syncReportManager = this.services.GetService<ISyncReportManager>();
                // The count is compared with lastNumber, so timeouts and wake-ups that find the
                // same count send nothing.
                int number =  syncReportManager.GetNumberOfCompletedRecords();
                if (number != this.lastNumber)
                {
                    ILibraryInfoManager libraryInfoManager = this.services.GetService<ILibraryInfoManager>();
                    int totalNumber = libraryInfoManager.GetRecordIds().Count();

                    ProgressEventArgs.States state = ProgressEventArgs.States.Unstarted;
                    // With 10 records, a count of 0 gives Running 0/10 and 4 gives Running 4/10. A
                    // count of 10 or more gives Completed, in which case lastNumber stores the
                    // total while CurrentProgress still carries the raw count.
                    if (number <= 0)
                    {
                        state = ProgressEventArgs.States.Running;
                        this.lastNumber = number;
                    }
                    else if (number >= totalNumber)
                    {
                        state = ProgressEventArgs.States.Completed;
                        this.lastNumber = totalNumber;
                    }
                    else
                    {
                        state = ProgressEventArgs.States.Running;
                        this.lastNumber = number;
                    }
                    ProgressEventArgs args = new ProgressEventArgs
                    {
                        CurrentProgress = number,
                        State = state,
                        TotalProgress = totalNumber
                    };
                    this.OnProcessProgressed(args);
                }
            }
            catch
            {
            }
            finally
            {
                // Released in finally, so an exception from a service or a subscriber, already
                // swallowed above, cannot keep later runs from acquiring the token.
                ThreadSafeAccessor.ReturnAccess(ref this.eventRaiseToken);
            }
        }

        private void RegisterFileSearchProgress()
        {
            FileSearchProgress searchProgress = this.services.GetService<FileSearchProgress>();
            // Subscribing lets search changes wake the wait callback instead of leaving it until
            // the next interval.
            searchProgress.PropertyChanged += new PropertyChangedEventHandler(this.searchProgress_PropertyChanged);
            this.registeredSearchProgress = searchProgress;
        }

        private void UnregisterFileSearchProgress()
        {
            if (this.registeredSearchProgress  != null)
            {
                this.registeredSearchProgress.PropertyChanged -= new PropertyChangedEventHandler(this.searchProgress_PropertyChanged);
                // Cleared after detaching, so IsReadyToRaiseEvent reports false once stopped.
                this.registeredSearchProgress = null;
            }
        }

        private bool IsReadyToRaiseEvent()
        {
            if (this.registeredSearchProgress == null)
            {
                return false;
            }
            else
            {
                // A registered search that is still in None means nothing is sent yet.
                if (this.registeredSearchProgress.SearchState == FileSearchStates.None)
                {
                    return false;
                }
            }
            return true;
        }

        private void searchProgress_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            try
            {
                FileSearchProgress fileSearchProgress = (FileSearchProgress)sender;

                // Every state except None, and every new LastResult, signals waitObject. The
                // callback then decides from the count whether anything is sent.
                if (e.PropertyName == "SearchState")
                {
                    switch (fileSearchProgress.SearchState)
                    {
                        case FileSearchStates.None:
                            break;
                        case FileSearchStates.Unstarted:
                            this.waitObject.Set();
                            break;
                        case FileSearchStates.Searching:
                            this.waitObject.Set();
                            break;
                        case FileSearchStates.Completed:
                            this.waitObject.Set();
                            break;
                        case FileSearchStates.Aborted:
                            this.waitObject.Set();
                            break;
                        case FileSearchStates.Cancelled:
                            this.waitObject.Set();
                            break;
                        default:
                            break;
                    }
                }
                else if (e.PropertyName == "LastResult")
                {
                    this.waitObject.Set();
                }

            }
            catch
            {

            }
        }
    }
}
