/*
 * Queues download records by RemoteId, runs them on a background polling loop and reports their
 * progress. QueueItem creates a MediaStoreDownloadTask in the Waiting state and stores it in a
 * bounded dictionary. The loop thread, started by the constructor, wakes once per second. On each
 * pass it first reaps tasks marked ProcessEnded and then starts waiting tasks until
 * MaximumProcessingItems are running. The tasks' completed and aborted events copy the final
 * progress into a second dictionary, so GetItemProgress can still answer after the loop has
 * removed the task. The volatile _stopping flag, set only during disposal, makes every public
 * entry point return early.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml.Serialization;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Upload.Components;
using WeApi = ElvaRia.Library.Api.Client;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    /// <summary>
    /// Also acts as a service provider, through a ServiceContainer chained to the parent, so tasks
    /// constructed with this instance can resolve services through it.
    /// </summary>
    class LocalMediaStoreDownloadManager : IDisposable, IServiceProvider, IDownloadManager
    {
        #region IDisposable

        /// <summary>
        /// Set after the first teardown, so later Dispose calls and the finalizer do nothing.
        /// </summary>
        private bool disposed;
        private ServiceContainer services;

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Runs the same teardown from Dispose and from the finalizer, because the flag is not
        /// consulted. Each step swallows its own exceptions, so the container is still disposed and
        /// the instance still marked disposed even if stopping the loop or the tasks throws.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    this.StopDownloadManager();
                }
                catch
                {
                }

                try
                {
                    this.services.Dispose();
                }
                catch
                {

                }

                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider

        /// <summary>
        /// Delegates to the ServiceContainer, which asks the parent provider for any type not added
        /// to it directly; returns null once the container reference is missing.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
                return this.services.GetService(serviceType);
            else
                return null;
        }

        #endregion

        #region Private fields

        /// <summary>
        /// Volatile so the loop thread sees the stop request without taking a lock; checked at the
        /// top of each loop pass and by every public entry point.
        /// </summary>
        private volatile bool _stopping;
        /// <summary>
        /// Guards _downloadItemList only; _downloadItemProgressList is locked on the dictionary
        /// object itself.
        /// </summary>
        private readonly object _accessLocker;
        private Thread _downloadManagerThread;
        /// <summary>
        /// One task per RemoteId, holding both waiting and running tasks until the loop reaps them
        /// after ProcessEnded is set.
        /// </summary>
        private Dictionary<string, MediaStoreDownloadTask> _downloadItemList;
        /// <summary>
        /// Number of started tasks not yet reaped; incremented and decremented only inside
        /// PerformDownloadTask, on the loop thread.
        /// </summary>
        private int _currentRunningControllerCount;
        /// <summary>
        /// Copies of the last progress of completed or aborted tasks, keyed by RemoteId; this class
        /// only adds or replaces entries.
        /// </summary>
        private Dictionary<string, ProcessProgress> _downloadItemProgressList;

        #endregion

        /// <summary>
        /// Silently drops the request when stopping, when the record is null or has a blank
        /// RemoteId, or when the queue is full. For a RemoteId already queued, the existing task is
        /// kept. The record manager is still told about it, so its list can hold the id twice until
        /// DeleteDownloadingItem removes every copy.
        /// </summary>
        void IDownloadManager.QueueItem(RecordContent record)
        {
            if (this._stopping)
                return;

            if (record == null)
                return;

            if (!this.IsValidRecord(record))
                return;

            // The task is built outside the lock. Capacity is checked inside
            // CreateNewDownloadProcess under its own lock, and a null result means the queue was
            // full or the manager is stopping.
            MediaStoreDownloadTask downloadController = this.CreateNewDownloadProcess(record);
            if (downloadController == null)
                return;

            lock (this._accessLocker)
            {
                if (!this._downloadItemList.ContainsKey(record.RemoteId))
                    this._downloadItemList.Add(record.RemoteId, downloadController);
                else
                {
                    // The freshly created task was never started; it is disposed so its event
                    // subscriptions and resources do not linger.
                    downloadController.Dispose();
                    downloadController = null;
                }
            }

            // Only a LocalMediaStoreRecordManager is told; any other IRecordManager implementation
            // gets no downloading notice.
            LocalMediaStoreRecordManager recordMgr = this.GetService<IRecordManager>() as LocalMediaStoreRecordManager;
            if (recordMgr != null)
                recordMgr.AddDownloadingItem(record.RemoteId);
        }

        /// <summary>
        /// Returns null while stopping or for a null record, and ProcessProgress.Empty for a blank
        /// RemoteId. Otherwise it returns the live progress of a queued task, or the saved snapshot
        /// of one the loop has already removed, or null if neither exists.
        /// </summary>
        ProcessProgress IDownloadManager.GetItemProgress(RecordContent record)
        {
            ProcessProgress progress = null;

            if (this._stopping)
                return null;

            if (record == null)
                return null;

            if (!this.IsValidRecord(record))
                return ProcessProgress.Empty;

            MediaStoreDownloadTask downloadController;
            lock (this._accessLocker)
                this._downloadItemList.TryGetValue(record.RemoteId, out downloadController);

            if (downloadController != null)
                progress = downloadController.CurrentProgress;
            else
            {
                // Reached after the loop has reaped the task; the snapshot written by the
                // completed or aborted handler keeps the final status visible.
                lock (this._downloadItemProgressList)
                    this._downloadItemProgressList.TryGetValue(record.RemoteId, out progress);
            }

            return progress;
        }

        Stream IDownloadManager.GetRemoteResource(Uri resourceUri)
        {
            if (this._stopping)
                return null;

            // Returns null while stopping; otherwise hands the URI to the resolved
            // IResourceManager.
            return this.GetService<IResourceManager>().GetResourceStream(resourceUri);
        }

        /// <summary>
        /// Returns false only while stopping or for a null record. It reports true both when a task
        /// was found and signalled and when no task exists for the RemoteId.
        /// </summary>
        bool IDownloadManager.CancelItem(RecordContent record)
        {
            bool canceled = false;

            if (this._stopping)
                return canceled;

            if (record == null)
                return canceled;

            MediaStoreDownloadTask downloadController;
            lock (this._accessLocker)
                this._downloadItemList.TryGetValue(record.RemoteId, out downloadController);

            if (downloadController != null)
            {
                // A task still flagged Waiting has not been started by the loop; marking it ended
                // lets the next pass remove and dispose it. Because it never set
                // ProcessHasStarted, the running count stays unchanged.
                if ((downloadController.CurrentProgress.Status & ProcessStatus.Waiting) > 0)
                    downloadController.ProcessEnded = true;

                // Assigning Aborting replaces the combined flags, so the Waiting bit is gone and
                // the loop will not start this task afterwards.
                downloadController.CurrentProgress.Status = ProcessStatus.Aborting;
                downloadController.RequestToStop();
                canceled = true;
            }
            else
                canceled = true;

            return canceled;
        }

        /// <summary>
        /// Read on every loop pass. Left at its default of 0, no waiting task is ever started.
        /// </summary>
        public int MaximumProcessingItems { get; set; }

        /// <summary>
        /// Caps queued plus running tasks. Left at its default of 0, every QueueItem call is
        /// dropped, so it must be set before queuing.
        /// </summary>
        public int MaximumWaitingItems { get; set; }

        /// <summary>
        /// Copied into each new task and used by DeleteFiles to locate an aborted task's files.
        /// </summary>
        public string BinaryDirPath { get; set; }

        #region Constructor and destructor

        public LocalMediaStoreDownloadManager(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this._accessLocker = new object();
            this._downloadItemList = new Dictionary<string, MediaStoreDownloadTask>();
            this._downloadItemProgressList = new Dictionary<string, ProcessProgress>();
            // The loop starts at once, before any properties are set; it rereads them each pass,
            // so setting them afterwards still takes effect.
            this._downloadManagerThread = new Thread(this.PerformDownloadTask);
            this._downloadManagerThread.IsBackground = true;
            this._downloadManagerThread.Start();
        }

        ~LocalMediaStoreDownloadManager()
        {
            this.Dispose(false);
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Order matters: raise the flag, give the loop time to exit, then stop the tasks once the
        /// loop can no longer start new ones.
        /// </summary>
        private void StopDownloadManager()
        {
            this._stopping = true;

            // 1500 ms is longer than the loop's 1000 ms sleep, so a loop that is sleeping can
            // wake, see the flag and exit before Abort is used.
            if (!this._downloadManagerThread.Join(1500))
                this._downloadManagerThread.Abort();

            this.StopAllProcessingItems();
        }

        private bool IsValidRecord(RecordContent record)
        {
            if (record == null || string.IsNullOrWhiteSpace(record.RemoteId))
                return false;

            return true;
        }

        /// <summary>
        /// Each pass works on a snapshot of the tasks, so QueueItem and CancelItem can change the
        /// dictionary while the pass runs.
        /// </summary>
        private void PerformDownloadTask()
        {
            while (!this._stopping)
            {
                List<MediaStoreDownloadTask> downloadTaskList = null;
                lock (this._accessLocker)
                    downloadTaskList = this._downloadItemList.Values.ToList();

                if (downloadTaskList != null && downloadTaskList.Count > 0)
                {
                    #region Remove the items that had been completed

                    // Lazily evaluated over the snapshot. A task that ends after this point is
                    // reaped on the next pass.
                    var removableTaskList = downloadTaskList.Where(task => task.ProcessEnded);
                    if (removableTaskList != null && removableTaskList.Count() > 0)
                    {
                        foreach (var removableTask in removableTaskList)
                        {
                            if (removableTask != null)
                            {
                                lock (this._accessLocker)
                                    this._downloadItemList.Remove(removableTask.RecordDetail.RemoteId);

                                LocalMediaStoreRecordManager recordMgr = this.GetService<IRecordManager>() as LocalMediaStoreRecordManager;
                                if (recordMgr != null)
                                    recordMgr.DeleteDownloadingItem(removableTask.RecordDetail.RemoteId);
                                
                                // Only started tasks held a running slot. For example, with two
                                // running tasks, reaping one started task leaves the count at 1,
                                // while reaping a cancelled waiting task leaves it at 2.
                                if (removableTask.ProcessHasStarted)
                                {
                                    this._currentRunningControllerCount--;

                                    if (this._currentRunningControllerCount < 0)
                                        this._currentRunningControllerCount = 0;
                                }

                                removableTask.Dispose();
                            }
                        }
                    }

                    #endregion

                    // Start order follows the snapshot order. For example, with
                    // MaximumProcessingItems 2, one task running and three waiting, only the first
                    // waiting task starts; the count then reaches 2 and the loop breaks.
                    var waitingTaskList = downloadTaskList.Where(task => (task.CurrentProgress.Status & ProcessStatus.Waiting) > 0);
                    if (waitingTaskList != null && waitingTaskList.Count() > 0)
                    {
                        foreach (var waitingTask in waitingTaskList)
                        {
                            if (this._currentRunningControllerCount >= this.MaximumProcessingItems)
                                break;

                            waitingTask.Start(false);
                            // Marks the task so that reaping it later releases its running slot.
                            waitingTask.ProcessHasStarted = true;
                            this._currentRunningControllerCount++;
                        }
                    }
                }

                // The one-second sleep sets the delay both for starting queued tasks and for
                // removing finished ones.
                Thread.Sleep(1000);
            }
        }

        /// <summary>
        /// Capacity counts every task in the dictionary, waiting or running. For example, with
        /// MaximumWaitingItems 5 and five tasks queued, this returns null and the record is not
        /// queued.
        /// </summary>
        private MediaStoreDownloadTask CreateNewDownloadProcess(RecordContent record)
        {
            if (this._stopping)
                return null;

            if (record == null)
                return null;

            #region Check whether the downloader cache is full

            lock (this._accessLocker)
            {
                if (this._downloadItemList.Count >= this.MaximumWaitingItems)
                    return null; // The item cache is full...
            }

            #endregion

            // The initial Waiting flag is what the loop filters on before calling Start.
            MediaStoreDownloadTask thread = new MediaStoreDownloadTask(this)
            {
                BinaryDirPath = this.BinaryDirPath,
                RecordDetail = record,
                CurrentProgress = { Status = ProcessStatus.Waiting | ProcessStatus.Step1 }
            };

            // The ProcessStarted handler is empty. The aborted and completed handlers save the
            // final progress and set ProcessEnded, which leads to removal.
            thread.ProcessStarted += new EventHandler(this.downloadController_ProcessStarted);
            thread.ProcessAborted += new EventHandler<ProcessAbortedEventArgs>(this.downloadController_ProcessAborted);
            thread.ProcessCompleted += new EventHandler(this.downloadController_ProcessCompleted);

            return thread;
        }

        /// <summary>
        /// Stops and disposes every remaining task and empties the dictionary; it is called only
        /// after the loop thread has been joined or aborted.
        /// </summary>
        private void StopAllProcessingItems()
        {
            if (this._downloadItemList.Count > 0)
            {
                foreach (var item in this._downloadItemList)
                {
                    item.Value.Stop();
                    item.Value.Dispose();
                }

                this._downloadItemList.Clear();
            }
        }

        /// <summary>
        /// Removes an aborted task's folder under BinaryDirPath, "Shared" and the media-store
        /// folder path, together with the sibling file of the same name plus ".xml". Failures are
        /// logged, not thrown.
        /// </summary>
        private void DeleteFiles(string xmlBaseUrlName)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(xmlBaseUrlName))
                    return;

                string xmlDirPath = Path.Combine(ElvaRia.IO.LongPath.Combine(this.BinaryDirPath, "Shared", ElvaRia.Components.CommonFolder.MediaStoreFolder.Instance.Path), xmlBaseUrlName);
                string xmlFilePath = string.Format("{0}.xml", xmlDirPath);
                if (Directory.Exists(xmlDirPath))
                    Directory.Delete(xmlDirPath, true);

                // File.Delete does not throw when the file is absent, so a task that never wrote
                // the XML file passes through quietly.
                File.Delete(xmlFilePath);
            }
            catch (Exception e)
            {
                IWriter debugWriter = this.GetService<IWriter>();
                if (debugWriter != null)
                    debugWriter.Write(e, null, "{41B6B422-E85B-43FD-8F25-7EA6F24CE2FB}");
            }
        }

        /// <summary>
        /// Copies status, progress and message into a new object, so later changes to the task's
        /// own progress, or disposing the task, leave the stored snapshot unchanged.
        /// </summary>
        private void AddOrUpdateDownloadItemProgress(string recordRemoteId, ProcessProgress currentProgress)
        {
            try
            {
                ProcessProgress progress = new ProcessProgress();
                progress.Status = currentProgress.Status;
                progress.Progress = currentProgress.Progress;
                progress.Message = currentProgress.Message;

                lock (this._downloadItemProgressList)
                {
                    if (!this._downloadItemProgressList.ContainsKey(recordRemoteId))
                        this._downloadItemProgressList.Add(recordRemoteId, progress);
                    else
                        this._downloadItemProgressList[recordRemoteId] = progress;
                }
            }
            catch (Exception e)
            {
                IWriter debugWriter = this.GetService<IWriter>();
                if (debugWriter != null)
                    debugWriter.Write(e, null, "{FD42EBB9-6C3D-4B7A-809C-0B64BE9D9265}");
            }
        }

        #endregion

        #region Controller event handlers

        private void downloadController_ProcessStarted(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Saves the final progress, marks the task ended for reaping and deletes its files. It
        /// then logs by message text: the two user-cancellation messages are written as plain notes
        /// with the title, a WebException inner exception gets a connectivity hint, and anything
        /// else is logged with the exception.
        /// </summary>
        private void downloadController_ProcessAborted(object sender, ProcessAbortedEventArgs e)
        {
            IWriter debugWriter = null;
            try
            {
                debugWriter = this.GetService<IWriter>();

                MediaStoreDownloadTask downloadController = (MediaStoreDownloadTask)sender;
                if (downloadController != null)
                {
                    this.AddOrUpdateDownloadItemProgress(downloadController.RecordDetail.RemoteId, downloadController.CurrentProgress);
                    downloadController.ProcessEnded = true;
                    this.DeleteFiles(downloadController.XmlBaseUrlName);
                }

                if (debugWriter != null)
                {
                    // The third argument makes the comparison case-insensitive, so only the exact
                    // wording matches, ignoring case.
                    if (string.Compare(e.Exception.Message, "The CLK installation operation was cancelled by user", true) == 0)
                    {
                        string errMsg = string.Format("{0} for MediaStore video with title \"{1}\"", e.Exception.Message, downloadController.RecordDetail.Title);
                        debugWriter.Write(null, errMsg, "{D72FD156-EB54-418E-9F31-ACC33EBE80C7}");
                    }
                    else if (string.Compare(e.Exception.Message, "The download operation was cancelled by user", true) == 0)
                    {
                        string errMsg = string.Format("{0} for MediaStore video with title \"{1}\"", e.Exception.Message, downloadController.RecordDetail.Title);
                        debugWriter.Write(null, errMsg, "{38EC1679-E1C7-4D6E-ABEE-3885C4E2D310}");
                    }
                    else if (e.Exception.InnerException != null && e.Exception.InnerException.GetType() == typeof(System.Net.WebException))
                    {
                        string errMsg = string.Format(
                            "Unable to connect to the remote server to download the MediaStore video with title \"{0}\"" + Environment.NewLine +
                            "Please check the proxy settings if exists and then make sure the internet connection is available.",
                            downloadController.RecordDetail.Title);
                        debugWriter.Write(null, errMsg, "{CAAADABF-2818-409A-83CC-B65ECD14ECF9}");
                    }
                    else
                        debugWriter.Write(e.Exception, "Error occurs while downloading and installing the mediastore content", "{8725B267-8967-4930-8B2C-6CF4E11352D8}");
                }
            }
            catch (Exception e2)
            {
                if (debugWriter != null)
                    debugWriter.Write(e2, null, "{99D499CA-1B18-4C23-B9C6-0D41CA7DA8E1}");
            }
        }

        /// <summary>
        /// Saves the final progress and marks the task ended; the loop removes and disposes it on
        /// its next pass.
        /// </summary>
        private void downloadController_ProcessCompleted(object sender, EventArgs e)
        {
            try
            {
                MediaStoreDownloadTask downloadController = (MediaStoreDownloadTask)sender;
                if (downloadController != null)
                {
                    this.AddOrUpdateDownloadItemProgress(downloadController.RecordDetail.RemoteId, downloadController.CurrentProgress);
                    downloadController.ProcessEnded = true;
                }
            }
            catch (Exception e2)
            {
                IWriter debugWriter = this.GetService<IWriter>();
                if (debugWriter != null)
                    debugWriter.Write(e2, null, "{A28D71F0-7DAE-492C-985D-807CE157A639}");
            }
        }

        #endregion
    }
}
