/*
 * Queues record downloads keyed by RemoteId and runs them on a background polling thread. Each
 * second the thread removes tasks marked ProcessEnded and starts queued tasks, up to
 * MaximumProcessingItems at a time. _downloadItemList is guarded by _accessLocker and holds live
 * tasks; _downloadItemProgressList is locked on itself and keeps the last progress of finished
 * tasks, so GetItemProgress can still answer after a task is removed. Task events set
 * ProcessEnded, which the loop acts on at its next pass. Dispose sets _stopping, waits for the
 * thread, then stops and disposes every remaining task.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using System.Threading;
using ElvaRia.Components.CommonFolder;
using ElvaRia.IO;
using ElvaRia.MediaStore.Components;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    internal class LocalWorkspaceDownloadManager : IDisposable, IServiceProvider, IDownloadManager
    {
        // IDisposable
        private bool disposed = false;
        /// <summary>
        /// Child container built over the parent provider, so GetService lookups fall back to the
        /// parent when a service is not registered here.
        /// </summary>
        private ServiceContainer services;
        //variables
        private volatile bool _stopping = false;
        /// <summary>
        /// Guards _downloadItemList only; the progress dictionary is locked on itself instead.
        /// </summary>
        private readonly object _accessLocker;

        private Thread _downloadManagerThread;
        /// <summary>
        /// Live tasks keyed by RecordContent.RemoteId, including both queued and running ones;
        /// MaximumWaitingItems caps its size.
        /// </summary>
        private Dictionary<string, WorkspaceDownloadTask> _downloadItemList;
        /// <summary>
        /// Count of started tasks not yet removed; only the worker thread reads or changes it, so
        /// it needs no lock.
        /// </summary>
        private int _currentRunningTaskCount =0;
        
        //keep the itemId & the last process status
        private Dictionary<string, ProcessProgress> _downloadItemProgressList;


        // IDispose implementation
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Both the finalizer and Dispose() take the same path; each step swallows its exceptions
        /// so a failure stopping the thread does not stop the container from being disposed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    StopDownloadManager();
                }
                catch { }
                try
                {
                    services.Dispose();
                }
                catch { }

                disposed = true;
            }
        }
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }

        /// <summary>
        /// Returns silently when stopping, when the record or its RemoteId is blank, or when the
        /// queue is full (CreateNewDownloadProcess returns null).
        /// </summary>
        void IDownloadManager.QueueItem(RecordContent record)
        {
            WorkspaceDownloadTask downloadController;
            if (_stopping)
                return;
            if (record == null)
                return;
            if (!IsValidRecord(record))
                return;
            downloadController = CreateNewDownloadProcess(record);
            if (downloadController == null)
                return;

            lock (_accessLocker)
            {
                // The task is built before the lock, so a duplicate RemoteId leaves the existing
                // task in place and the new one is disposed.
                if (!_downloadItemList.ContainsKey(record.RemoteId))
                    _downloadItemList.Add(record.RemoteId, downloadController);
                else
                {
                    downloadController.Dispose();
                    downloadController = null;
                }
            }
            // Only the concrete LocalWorkspaceRecordManager is told about the item; this runs for
            // a duplicate too, because nothing above returns in that case.
            var localManager = this.GetService<IRecordManager>() as LocalWorkspaceRecordManager; 
            if (localManager != null)
            {
                localManager.AddDownloadingItem(record.RemoteId);
            }
        }

        /// <summary>
        /// Returns null when stopping, for a null record or for an unknown RemoteId, and
        /// ProcessProgress.Empty for a blank RemoteId. Otherwise it returns the live task's
        /// progress, or the copy saved when the task aborted or completed.
        /// </summary>
        ProcessProgress IDownloadManager.GetItemProgress(RecordContent record)
        {
            ProcessProgress progress = null;

            if (_stopping)
                return null;
            if (record == null)
                return null;
            if (!IsValidRecord(record))
                return ProcessProgress.Empty;

            WorkspaceDownloadTask downloadTask;

            lock (_accessLocker)
            {
                _downloadItemList.TryGetValue(record.RemoteId, out downloadTask);
            }
            if (downloadTask != null)
            {
                progress = downloadTask.CurrentProgress;
            }
            else
            {
                lock (_downloadItemProgressList)
                {
                    _downloadItemProgressList.TryGetValue(record.RemoteId, out progress);
                }
            }

            return progress;
        }

        System.IO.Stream IDownloadManager.GetRemoteResource(Uri resourceUri)
        {
            if (_stopping)
                return null;

            // Passes the call straight to the registered IResourceManager; only the stopping check
            // happens here.
            return this.GetService<IResourceManager>().GetResourceStream(resourceUri);
        }

        /// <summary>
        /// Returns true for any non-null record while running, even when no task exists for it.
        /// </summary>
        bool IDownloadManager.CancelItem(RecordContent record)
        {
            bool result = false;

            if (_stopping)
                return result;
            if (record == null)
                return result;

            WorkspaceDownloadTask downloadTask;

            lock (_accessLocker)
            {
                _downloadItemList.TryGetValue(record.RemoteId, out downloadTask);
            }

            if (downloadTask != null)
            {
               // IsQueued is tested before Status is overwritten on the next line. A task that was
               // never started is marked ended here, so the worker removes it on its next pass; a
               // started task is asked to stop through RequestToStop.
               if((downloadTask.CurrentProgress.Status & ProcessStatus.IsQueued) > 0)
               {
                    downloadTask.ProcessEnded = true;
               }
               downloadTask.CurrentProgress.Status = ProcessStatus.Canceled;//let the main thread know
               downloadTask.RequestToStop();
               result = true;
            }
            else
            {
                result = true;
            }
            return result;
        }

       public string BinaryDirPath { get; set; }
       /// <summary>
       /// Read by the worker on every pass, so it can be set after construction; while it is 0 no
       /// queued task is started.
       /// </summary>
       public int MaximumProcessingItems { get; set; }
       /// <summary>
       /// QueueItem rejects new records once this many tasks are already in the list, counting
       /// running ones.
       /// </summary>
       public int MaximumWaitingItems { get; set; }


        //constructor
        public LocalWorkspaceDownloadManager(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            _accessLocker = new object();
            _downloadItemList = new Dictionary<string, WorkspaceDownloadTask>();          
            _downloadItemProgressList = new Dictionary<string, ProcessProgress>();
            // The worker starts inside the constructor, before the properties can be set; it is a
            // background thread, so it does not keep the process alive.
            _downloadManagerThread = new Thread(new ThreadStart(PerformDownloadTask));
            _downloadManagerThread.IsBackground = true;
            _downloadManagerThread.Start();


        }
       //destructor
        ~LocalWorkspaceDownloadManager()
        {
            Dispose(false);
        }

        //Private methods
        private void StopDownloadManager()
        {
            _stopping = true;
            // The loop sleeps 1000 ms between passes, so a 1500 ms join normally covers one sleep
            // plus a pass before Abort is used.
            if (!_downloadManagerThread.Join(1500))
            {
                _downloadManagerThread.Abort();
            }
            //check the process status of all processing item
            StopAllProcessingItems();
        }
        private bool IsValidRecord(RecordContent record)
        {
            if (record == null || string.IsNullOrWhiteSpace(record.RemoteId))
            {
                // Invalid request. Do nothing.
                return false;
            }
            return true;
        }
        /// <summary>
        /// Each pass copies the task list under the lock and then works on the copy, so QueueItem
        /// and CancelItem are not blocked while tasks are started or disposed.
        /// </summary>
        private void PerformDownloadTask()
        {
            while (!_stopping)
            {
                List<WorkspaceDownloadTask> itemList = null;

                lock (_accessLocker)
                {
                    itemList = _downloadItemList.Values.ToList();
                }
                if (itemList != null && itemList.Count > 0)
                {
                    //remove any available canceled item
                    var canceledList = (from controller in itemList where controller.ProcessEnded select controller);
                    if (canceledList != null && canceledList.Count() > 0)
                    {
                        foreach (var item in canceledList)
                        {
                            if (item != null)
                            {
                                lock (_accessLocker)
                                {
                                    _downloadItemList.Remove(item.RecordDetail.RemoteId);
                                }
                                var localManager = this.GetService<IRecordManager>() as LocalWorkspaceRecordManager; 
                                if (localManager != null)
                                {
                                    localManager.DeleteDownloadingItem(item.RecordDetail.RemoteId);
                                }

                                // Only tasks that were actually started count toward the running
                                // total. The total is clamped at 0, so a stray decrement cannot
                                // push it negative.
                                if (item.ProcessHasStarted)
                                {
                                    _currentRunningTaskCount--;
                                    if (_currentRunningTaskCount < 0)
                                        _currentRunningTaskCount = 0;
                                }

                                item.Dispose();
                            }
                        }
                    }

                    //find any available and ready item for start
                    var waitingItemList = (from controller in itemList where (controller.CurrentProgress.Status & ProcessStatus.IsQueued) > 0 select controller);
                    if (waitingItemList != null && waitingItemList.Count() > 0)
                    {
                        foreach (var item in waitingItemList)
                        {
                            // Example: with MaximumProcessingItems 2, one running task and three
                            // queued tasks, one task is started and the loop breaks.
                            if (_currentRunningTaskCount >= this.MaximumProcessingItems)
                                break;//stop any check now
                            item.Start(false);
                            // Set so that the removal step later decrements the running count for
                            // this task.
                            item.ProcessHasStarted = true;
                            //accumulate the process count
                            _currentRunningTaskCount++;
                        }
                    }

                }
                //let the thread sleep for a second
                Thread.Sleep(1000);
            }
        }
        private WorkspaceDownloadTask CreateNewDownloadProcess(RecordContent record)
        {
            WorkspaceDownloadTask result = null;

            if (_stopping)
                return null;
            if (record == null)
                return null;

            lock (_accessLocker)
            {
                // Example: with MaximumWaitingItems 5 and five entries already present, this
                // returns null and the record is not queued.
                if (_downloadItemList.Count >= this.MaximumWaitingItems)
                    return null;
            }

            result = new WorkspaceDownloadTask(this)
            {
                BinaryDirPath = this.BinaryDirPath,
                RecordDetail = record,
                CurrentProgress = { Status = ProcessStatus.Pending | ProcessStatus.IsQueued }
            };

            // The handlers run on whatever thread the task raises them from; they only set
            // ProcessEnded and store progress, and leave removal to the worker loop.
            result.ProcessStarted += downloadController_ProcessStarted;
            result.ProcessAborted += downloadController_ProcessAborted;
            result.ProcessCompleted += downloadController_ProcessCompleted;

            return result;
        }

        private void StopAllProcessingItems()
        {
            // Stop is called before Dispose for each task, and the list is cleared afterwards so
            // no disposed task stays reachable.
            if (_downloadItemList.Count > 0)
            {
                foreach (var item in _downloadItemList)
                {
                    item.Value.Stop();
                    item.Value.Dispose();
                }
                _downloadItemList.Clear();
            }
        }

        private void DeleteFiles(string assetRemoteId)
        {
            try
            {
                // The path is BinaryDirPath, then "Shared", then the workspace folder path, then
                // the upper-cased RemoteId; the manifest is a sibling file with the same name plus
                // ".xml".
                string assetDir = System.IO.Path.Combine(ElvaRia.IO.LongPath.Combine(BinaryDirPath, "Shared", WorkspaceFolder.Instance.Path), assetRemoteId.ToUpper());
                string assetManifestPath = assetDir + ".xml";
                if (System.IO.Directory.Exists(assetDir))
                {
                    System.IO.Directory.Delete(assetDir, true);
                }
                // File.Delete does not throw when the file is absent, so a missing manifest is
                // fine; other IO errors go to the writer instead of propagating.
                System.IO.File.Delete(assetManifestPath);
            }
            catch (Exception ex)
            {
                var writer = this.GetService<IWriter>();
                if (writer != null)
                {
                    writer.Write(ex, null, "{234FD430-F2BC-4D7C-868F-B3BF138F6AB0}");
                }
            }
        }
        private void AddOrUpdateDownloadItemProgress(string recordRemoteId, ProcessProgress currentProgress)
        {
            try
            {
                // The fields are copied into a new object, so the stored value does not follow
                // later changes to the task's own progress object after the task is disposed.
                ProcessProgress newProgress = new ProcessProgress();
                newProgress.Status = currentProgress.Status;
                newProgress.Progress = currentProgress.Progress;
                newProgress.Message = currentProgress.Message;

                lock (_downloadItemProgressList)
                {
                    if (!_downloadItemProgressList.ContainsKey(recordRemoteId))
                    {   //add item
                        // Add when the id is new, overwrite otherwise, so each RemoteId keeps only
                        // its most recent outcome.
                        _downloadItemProgressList.Add(recordRemoteId, newProgress);
                    }
                    else
                    {   //update item
                        _downloadItemProgressList[recordRemoteId] = newProgress;
                    }
                }
            }
            catch (Exception ex)
            {
                var writer = this.GetService<IWriter>();
                if (writer != null)
                {
                    writer.Write(ex, null, "{956BC04F-7486-421C-AEE2-003DBDF71511}");
                }
            }
        }

        private void downloadController_ProcessStarted(object sender, EventArgs e)
        {
        }
        /// <summary>
        /// Saves the final progress, marks the task ended and deletes its files, then picks a log
        /// message. The two cancel messages are matched by exact, case-insensitive text, and a
        /// WebException inner exception gets a connectivity hint. Any other failure logs the full
        /// exception.
        /// </summary>
        private void downloadController_ProcessAborted(object sender, ProcessAbortedEventArgs e)
        {
            IWriter writer = null;

            try
            {
                writer = this.GetService<IWriter>();
                var downloadController = (WorkspaceDownloadTask)sender;
                if (downloadController != null)
                {

                    AddOrUpdateDownloadItemProgress(downloadController.RecordDetail.RemoteId, downloadController.CurrentProgress);

                    // Setting ProcessEnded here is what lets the worker loop remove the task and
                    // free its running slot.
                    downloadController.ProcessEnded = true;
                    DeleteFiles(downloadController.RecordDetail.RemoteId);
                }

                if (writer != null)
                {
                    if (string.Compare(e.Exception.Message, "The CLK installation operation was cancelled by user", true) == 0)
                    {
                        //ncd
                        string message = string.Format("{0} for Workspace video with title \"{1}\"", e.Exception.Message, downloadController.RecordDetail.Title);
                        writer.Write(null, message, "{96B6C3AD-D4BA-49CC-ABE2-6914B7CCC510}");
                    }
                    else if (string.Compare(e.Exception.Message, "The download operation was cancelled by user", true) == 0)
                    {
                        //cd
                        string message = string.Format("{0} for Workspace video with title \"{1}\"", e.Exception.Message, downloadController.RecordDetail.Title);
                        writer.Write(null, message, "{B0912CCE-EE0A-4F77-A870-15A829247881}");
                    }
                    else if (e.Exception.InnerException != null && e.Exception.InnerException.GetType() == typeof(System.Net.WebException))
                    {
                        string message = string.Format("Unable to connect to the remote server to download the Workspace video with title \"{0}\"\r\nPlease check the proxy settings if exists and then make sure the internet connection is available.", downloadController.RecordDetail.Title);
                        writer.Write(null, message, "{58EAF202-4A52-4921-8708-64D6FC08EBAD}");
                    }
                    else
                    {
                        writer.Write(e.Exception, "Error occurs while downloading and installing the workspace content", "{55E60C40-7AFE-4550-9C32-F9DC2E13A226}");
                    }
                }
            }
            catch (Exception ex)
            {
                if (writer != null)
                {
                    writer.Write(ex, null, "{EF2EC0A0-6193-4A47-8837-501C4DD2721D}");
                }
            }

        }
        /// <summary>
        /// Unlike the abort path, this keeps the downloaded files; it stores the final progress and
        /// marks the task ended so the worker removes it.
        /// </summary>
        private void downloadController_ProcessCompleted(object sender, EventArgs e)
        {
            try
            {
                var downloadController = (WorkspaceDownloadTask)sender;
                if (downloadController != null)
                {
                    AddOrUpdateDownloadItemProgress(downloadController.RecordDetail.RemoteId, downloadController.CurrentProgress);
                    downloadController.ProcessEnded = true;
                }
            }
            catch (Exception ex)
            {
                var writer = this.GetService<IWriter>();
                if (writer != null)
                {
                    writer.Write(ex, null, "{557BCD45-FCAE-46DF-855C-77DBC71A1E18}");
                }
            }
        }
    }
}
