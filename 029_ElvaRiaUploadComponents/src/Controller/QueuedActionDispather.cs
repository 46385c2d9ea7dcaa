using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Threading;

namespace ElvaRia.Upload.Components.Controller
{
    /// <summary>
    /// Dispatch actions to be executed one at a time
    /// </summary>
    public class QueuedActionDispather : IDisposable, IServiceProvider
    {
        private bool disposed;

        /// <summary>
        /// Container for services
        /// </summary>
        private ServiceContainer services;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if(!this.disposed)
            {
                try
                {
                    this.services.Dispose();
                }
                catch { }

                this.disposed = true;
            }
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if(this.services != null)
                return this.services.GetService(serviceType);
            else
                return null;
        }

        /// <summary>
        /// The time interval to wait while no requests is being executed and checking before the action is timeout (in milliseconds)
        /// </summary>
        private const int WAIT_INTERVAL = 500;

        /// <summary>
        /// Maximum number of requests to keep in queue
        /// </summary>
        public int MaximumWaitInQueue
        {
            get;
            set;
        }

        /// <summary>
        /// Maximum time to wait while no requests is being executed (in milliseconds)
        /// </summary>
        public int WaitTimeout
        {
            get;
            set;
        }

        public QueuedActionDispather(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            this.requestLock = new Mutex(false);

            // By default a request waits up to 30 s, and only one request may wait behind the
            // newest.
            this.WaitTimeout = 30 * 1000;
            this.MaximumWaitInQueue = 1;
        }

        ~QueuedActionDispather()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Queue an action in the request queue
        /// </summary>
        /// <param name="callback"></param>
        /// <returns></returns>
        public QueuedActionResult QueueAction(Action callback)
        {
            // Ids come from Interlocked.Increment, so each request gets a distinct, rising id; the
            // first request is 1.
            QueuedActionResult result = new QueuedActionResult()
                {
                    Id = Interlocked.Increment(ref this.lastRequestId)
                };

            //queue in thread pool
            ThreadPool.QueueUserWorkItem((state)=>
            {
                //waiting
                result.ActionState = QueuedActionStates.Waiting;

                //check if any new requests has been created meanwhile
                if(result.Id < (this.lastRequestId - this.MaximumWaitInQueue))
                {
                    // A request is dropped when more than MaximumWaitInQueue requests were queued
                    // after it. With the default of 1 and ids 1, 2, 3 queued, id 1 sees 1 < 3 - 1
                    // and becomes OutOfQueue, while id 2 (2 < 2 is false) keeps waiting.
                    result.ActionState = QueuedActionStates.OutOfQueue;
                    return;
                }

                // Only the wait intervals are counted, not time spent elsewhere. The first wait
                // never times out. With WaitTimeout 30000, the loop gives up when totalWait
                // reaches 30500, after 61 waits of 500 ms.
                int totalWait = 0;

                //try to enter the exclusive region
                bool success = this.requestLock.WaitOne(QueuedActionDispather.WAIT_INTERVAL);
                totalWait += QueuedActionDispather.WAIT_INTERVAL;

                // The queue position is checked again on every interval, so a newer request can
                // push this one out while it waits.
                while(!success)
                {
                    //check if any new requests has been created meanwhile
                    if(result.Id < (this.lastRequestId - this.MaximumWaitInQueue))
                    {
                        result.ActionState = QueuedActionStates.OutOfQueue;
                        return;
                    }

                    //after a period of time of waiting, try again
                    success = this.requestLock.WaitOne(QueuedActionDispather.WAIT_INTERVAL);
                    totalWait += QueuedActionDispather.WAIT_INTERVAL;

                    //check if it is timeout
                    if (!success && totalWait > this.WaitTimeout)
                    {
                        result.ActionState = QueuedActionStates.Timeout;
                        return;
                    }
                }

                //run the action
                try
                {
                    // The mutex is held from here and released in finally, whether the callback
                    // returns or throws.
                    result.ActionState = QueuedActionStates.Running;

                    callback();

                    result.ActionState = QueuedActionStates.Completed;
                }
                catch (Exception err)
                {
                    // The exception is not rethrown or kept; the Aborted state is the only trace
                    // of it.
                    result.ActionState = QueuedActionStates.Aborted;
                }
                finally
                {
                    this.requestLock.ReleaseMutex();
                }
            });

            // This returns before the work item runs. Callers follow ActionState through
            // PropertyChanged, which is raised on the pool thread.
            return result;
        }

        /// <summary>
        /// Request lock
        /// </summary>
        private Mutex requestLock;

        private long lastRequestId;

        /// <summary>
        /// Queued action states
        /// </summary>
        public enum QueuedActionStates
        {
            None = 0,
            Waiting = 1,
            OutOfQueue = 2,
            Running = 3,
            Completed = 4,
            Aborted = 5,
            Timeout = 6
        }

        /// <summary>
        /// Observable status of one queued action; Id is set once at creation.
        /// </summary>
        public class QueuedActionResult : INotifyPropertyChanged
        {
            public event PropertyChangedEventHandler PropertyChanged;

            protected virtual void OnPropertyChanged(string propertyName)
            {
                if (this.PropertyChanged != null)
                {
                    this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
                }
            }

            /// <summary>
            /// Id of the request
            /// </summary>
            public long Id
            {
                get;
                set;
            }

            /// <summary>
            /// State of the action in the queue
            /// </summary>
            public QueuedActionStates ActionState
            {
                get
                {
                    return this.actionState;
                }
                set
                {
                    // PropertyChanged fires only on a real change, on the thread that set the
                    // state.
                    if (this.actionState != value)
                    {
                        this.actionState = value;
                        this.OnPropertyChanged("ActionState");
                    }
                }
            }
            private QueuedActionStates actionState;

            public QueuedActionResult()
            {
                this.actionState = QueuedActionStates.None;
            }
        }

    }
}
