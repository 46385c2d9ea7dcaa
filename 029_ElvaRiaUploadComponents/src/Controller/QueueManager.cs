using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;
using System.Threading;

using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.Controller
{
    /// <summary>
    /// A queue maintains data in a queue and dispatch the data to different
    /// processors.
    /// </summary>
    public class QueueManager : IDisposable, IServiceProvider
    {
        private bool disposed;

        /// <summary>
        /// Container for services
        /// </summary>
        private ServiceContainer services;

        private string categoryName;

        /// <summary>
        /// These flags are ints so Interlocked can use them. startingQueuedTask is 1 while a
        /// dispatch pass runs; stoppingQueueTask is 1 after StopQueue.
        /// </summary>
        private int startingQueuedTask;
        private int stoppingQueueTask;

        /// <summary>
        /// ProcessingCount counts how often this item has been started and is compared with
        /// MaxNumberOfTry.
        /// </summary>
        private class DataInfo
        {
            public object Data { get; set; }
            public Type DataType { get; set; }
            public int ProcessingCount { get; set; }
            public Func<IServiceProvider,ProcessControllerInThreadPool> Creator { get; set; }
        }
        private class ProcessorInfo
        {
            public ProcessControllerInThreadPool Processor { get; set; }
            public DataInfo Data { get; set; }
        }

        /// <summary>
        /// Waiting queue
        /// </summary>
        private Queue<DataInfo> waitingQueue;

        /// <summary>
        /// Processing list
        /// </summary>
        private List<ProcessorInfo> processingList;

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if(!this.disposed)
            {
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
        /// Maximum number of running processor
        /// </summary>
        public int MaxNumberOfProcess { get; set; }

        /// <summary>
        /// Maximum number of tries to process a data
        /// </summary>
        public int MaxNumberOfTry { get; set; }

        /// <summary>
        /// Function to create process controller for the added queue
        /// </summary>
        public Func<IServiceProvider,ProcessControllerInThreadPool> DefaultProcessorCreator { get; set; }

        public QueueManager(IServiceProvider parentProvider)
        {
            this.categoryName = this.GetType().Name;
            this.services = new ServiceContainer(parentProvider);

            this.startingQueuedTask = 0;
            this.stoppingQueueTask = 0;
            this.waitingQueue = new Queue<DataInfo>();
            this.processingList = new List<ProcessorInfo>();

            // By default there is one processor at a time and up to five starts per item.
            this.MaxNumberOfProcess = 1;
            this.MaxNumberOfTry = 5;
        }

        ~QueueManager()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Add a request in the waiting queue
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        public int QueueRequest(object data)
        {
            // Null data fails here on GetType with NullReferenceException, before the
            // ArgumentException check of the full overload.
            return this.QueueRequest(data, data.GetType(), this.DefaultProcessorCreator);
        }
        
        /// <summary>
        /// Add a request in the waiting queue
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        public int QueueRequest(object data
            , Func<IServiceProvider,ProcessControllerInThreadPool> creator)
        {
            return this.QueueRequest(data, data.GetType(), creator);
        }

        /// <summary>
        /// Add a request in the waiting queue
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        public int QueueRequest(object data, Type dataType)
        {
            return this.QueueRequest(data, dataType, this.DefaultProcessorCreator);
        }

        /// <summary>
        /// Add a request in the waiting queue
        /// </summary>
        /// <param name="data"></param>
        /// <returns>Total number of requests waiting in the queue</returns>
        public int QueueRequest(object data
            , Type dataType
            , Func<IServiceProvider,ProcessControllerInThreadPool> creator)
        {
            if(data == null)
                throw new System.ArgumentException("no data available");

            if (creator == null)
                throw new System.ArgumentException("no controller creator is specified");

            int totalDataInQueue = 0;
            lock(this.waitingQueue)
            {
                this.waitingQueue.Enqueue(new DataInfo()
                {
                    Creator = creator,
                    Data = data,
                    DataType = dataType
                });

                // The count is taken inside the lock and includes this item; dispatching may
                // change it before the caller reads it.
                totalDataInQueue = this.waitingQueue.Count;
            }

            // Dispatch happens after the queue lock is released and runs on the thread pool.
            this.StartQueuedTasks();

            return totalDataInQueue;
        }

        /// <summary>
        /// Reset the queue and clear any waiting items
        /// </summary>
        public void ResetQueue()
        {
            lock(this.waitingQueue)
            {
                // Only waiting items are cleared. Running processors go on, and an aborted one can
                // still re-queue its data.
                this.waitingQueue.Clear();
            }
        }

        /// <summary>
        /// Start the queue
        /// </summary>
        public void StartQueue()
        {
            // Clearing the flag only lets waiting items dispatch again; processors already stopped
            // are not restarted.
            this.stoppingQueueTask = 0;
            this.StartQueuedTasks();
        }

        /// <summary>
        /// Stop the queue
        /// </summary>
        public void StopQueue()
        {
            // The flag is set before stopping, so the StartQueuedTasks calls made by the abort and
            // complete handlers return at once. Re-queued data waits until StartQueue.
            this.stoppingQueueTask = 1;
            this.StopQueuedTasks();
        }

        /// <summary>
        /// Try to start all waiting requests
        /// </summary>
        /// <returns></returns>
        private void StartQueuedTasks()
        {
            if (this.stoppingQueueTask == 1)
                return;

            //try to start a task in the pool
            ThreadPool.QueueUserWorkItem((exe) =>
                {
                    //ensure only one start task is running
                if (Interlocked.CompareExchange(ref this.startingQueuedTask, 1, 0) != 0)
                    return;

                    // Only one pass dispatches at a time; a call that finds the flag set returns
                    // without work.
                    try
                    {
                        //examine the queue and start as many requests as possible
                        lock(this.processingList)
                        {
                            // Lock order is processingList, then waitingQueue. Keep this order in
                            // any code that takes both.
                            lock(this.waitingQueue)
                            {
                                while (this.waitingQueue.Count > 0
                                    && this.processingList.Count < this.MaxNumberOfProcess)
                                {
                                    //get the request
                                    DataInfo dataInfo = this.waitingQueue.Dequeue();

                                    //check if we are having the same data being processed in the queue
                                    ProcessorInfo processorInfo = this.processingList.FirstOrDefault((i) => i.Data.Data.Equals(dataInfo.Data));
                                    // When an equal Data object (by Equals) is already processing,
                                    // the dequeued item is dropped, not put back.
                                    if (processorInfo == null)
                                    {
                                        //request never processed before. start a new processor
                                        //prepare the workplace for processor
                                        var proc = this.StartProcessorAsync(dataInfo);

                                        if (proc != null)
                                        {
                                            //sucess in creating the processor
                                            //add the processor to the queue
                                            dataInfo.ProcessingCount++;
                                            processorInfo = new ProcessorInfo()
                                            {
                                                Data = dataInfo,
                                                Processor = proc
                                            };
                                            // This pass still holds processingList, so a handler
                                            // from the just-started processor blocks until this
                                            // entry is added and its removal can find it.
                                            this.processingList.Add(processorInfo);
                                        }
                                    }
                                }
                            }
                        }
                    }
                    finally
                    {
                        // Resetting in finally keeps an exception from blocking all later
                        // dispatch.
                        Interlocked.Exchange(ref this.startingQueuedTask, 0);
                    }

                    // Work queued while this pass was finishing would otherwise wait for a later
                    // event, so dispatch again if a slot and an item are both available.
                    bool pending;
                    lock(this.processingList)
                    {
                        lock(this.waitingQueue)
                        {
                            pending = this.waitingQueue.Count > 0
                                && this.processingList.Count < this.MaxNumberOfProcess;
                        }
                    }
                    if (pending)
                        this.StartQueuedTasks();
                });
        }

        /// <summary>
        /// Force all task running to stop
        /// </summary>
        /// <returns></returns>
        private void StopQueuedTasks()
        {
            lock(this.processingList)
            {
                // Holding the lock keeps the handlers, which remove entries on other threads, from
                // changing the list during this loop.
                foreach (var proc in this.processingList)
                {
                    proc.Processor.Stop();
                }
            }
        }

        /// <summary>
        /// Start process asynchronously
        /// </summary>
        private ProcessControllerInThreadPool StartProcessorAsync(DataInfo dataInfo)
        {
            //prepare the workplace for processor
            ServiceContainer container = new ServiceContainer(this);
            // The processor can get the data through GetService(DataType). Other lookups fall
            // through to this manager and then to its parent provider.
            container.AddService(dataInfo.DataType, dataInfo.Data);

            //create processor from the creator function
            var proc = dataInfo.Creator(container);
            if (proc == null)
                return null;

            //connect with the processor
            proc.ProcessAborted += this.ProcessControllerInThreadPool_ProcessAborted;
            // Handlers are attached before Start so no event can be missed.
            proc.ProcessCompleted += this.ProcessControllerInThreadPool_ProcessCompleted;
            proc.ProcessStarted += this.ProcessControllerInThreadPool_ProcessStarted;

            //start the processor
            proc.Start(false);

            return proc;
        }

        /// <summary>
        /// These are raised on the processor's thread, with the processor as sender.
        /// </summary>
        public event EventHandler ProcessStarted;
        public event EventHandler ProcessCompleted;
        public event EventHandler<ProcessAbortedEventArgs> ProcessAborted;

        protected virtual void OnProcessStarted(object sender, EventArgs e)
        {
            EventHandler handler = this.ProcessStarted;
            if (handler != null)
                handler(sender, e);
        }

        protected virtual void OnProcessCompleted(object sender, EventArgs e)
        {
            EventHandler handler = this.ProcessCompleted;
            if (handler != null)
                handler(sender, e);
        }

        protected virtual void OnProcessAborted(object sender, ProcessAbortedEventArgs e)
        {
            EventHandler<ProcessAbortedEventArgs> handler = this.ProcessAborted;
            if (handler != null)
                handler(sender, e);
        }

        /// <summary>
        /// When a processor started, forward the event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ProcessControllerInThreadPool_ProcessStarted(object sender, EventArgs e)
        {
            this.OnProcessStarted(sender, e);
        }

        /// <summary>
        /// When a processor stopped, try to start a new process
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ProcessControllerInThreadPool_ProcessCompleted(object sender, EventArgs e)
        {
            // The forwarded event fires before the entry is removed and before the next dispatch.
            this.OnProcessCompleted(sender, e);

            lock (this.processingList)
            {
                ProcessControllerInThreadPool proc = (ProcessControllerInThreadPool)sender;

                //Remove old service information
                var removeItem = this.processingList.FirstOrDefault((i) => i.Processor.Equals(proc));
                if(removeItem != null)
                    this.processingList.Remove(removeItem);
            }

            // The freed slot lets the next waiting item start.
            this.StartQueuedTasks();
        }

        /// <summary>
        /// When a processor aborted, try to start a new process
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ProcessControllerInThreadPool_ProcessAborted(object sender, ProcessAbortedEventArgs e)
        {
            this.OnProcessAborted(sender, e);

            ProcessorInfo processorInfo = null;
            lock (this.processingList)
            {
                //Remove old service information
                ProcessControllerInThreadPool proc = (ProcessControllerInThreadPool)sender;
                processorInfo = this.processingList.FirstOrDefault((i) => i.Processor.Equals(proc));
                
                if(processorInfo != null)
                    this.processingList.Remove(processorInfo);

                CvLogger.RecordMessage(e.Exception, "Error occurred while processing queued request."
                    , "{CA02BD79-6670-42BE-B169-723952C3CCE7}");
            }

            // The same DataInfo goes to the tail with its count kept. With MaxNumberOfTry 5, the
            // fifth abort leaves the count at 5, which is not < 5, so an item starts at most five
            // times.
            if(processorInfo!=null && processorInfo.Data.ProcessingCount < this.MaxNumberOfTry)
            {
                lock(this.waitingQueue)
                    this.waitingQueue.Enqueue(processorInfo.Data);
            }

            this.StartQueuedTasks();
        }
    }
}
