/*
 * Runs a background queue of video cache download jobs and mirrors their state onto library tree
 * node view models. Callers add or cancel jobs keyed by video Id. A thread started in the
 * constructor polls about every 150 ms, removes jobs marked ended and, while the loaded schedule
 * allows, starts queued jobs up to MaximumConcurrentJobs. Job event handlers set JobEnded and
 * update the node, which the next poll turns into removal and a refreshed control panel summary.
 * The job dictionary and running count are guarded by _accessLocker and the success counter by
 * _successfulCountLock; Dispose stops the thread and all jobs and deletes the temporary download
 * directory.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using System.Threading;
using System.Windows;
using ElvaRia.LocalCache.Manager.Interfaces;
using ElvaRia.LocalCache.Manager.Models;
using ElvaRia.LocalCache.Manager.Models.ControllerDataModels;
using ElvaRia.LocalCache.Manager.ViewModelControllers;
using ElvaRia.LocalCache.Manager.ViewModels;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Scheduler;

namespace ElvaRia.LocalCache.Manager.Controllers
{
    public class VideoDownloadManager : IDisposable, IServiceProvider
    {
        #region fields

        bool disposed;
        ServiceContainer services;

        /// <summary>
        /// Set only by StopDownloadManager. It is volatile so the poll loop and the add and cancel
        /// entry points read it without taking a lock.
        /// </summary>
        volatile bool _stopping;
        /// <summary>
        /// Guards _downloadJobs and _currentRunningJobCount. The poll loop also waits on this
        /// object with Monitor.Wait when outside the schedule window.
        /// </summary>
        readonly object _accessLocker;

        Thread _downloadManagerThread;

        /// <summary>
        /// Jobs keyed by LibraryVideo.Id, so a video has at most one job at a time. Entries stay
        /// until the poll loop sees JobEnded and removes them.
        /// </summary>
        Dictionary<int, VideoDownloadJob> _downloadJobs;

        /// <summary>
        /// Jobs started and not yet removed. The poll loop increments it when it starts a job and
        /// decrements it, floored at zero, when it removes a started job.
        /// </summary>
        int _currentRunningJobCount;

        /// <summary>
        /// Denominator of the progress summary. Fresh non-retry adds raise it and cancellations
        /// lower it.
        /// </summary>
        int _totalDownloads;

        /// <summary>
        /// Numerator of the progress summary, incremented by the completion handler under
        /// _successfulCountLock.
        /// </summary>
        int _successfulDownloads;

        readonly object _successfulCountLock;

        /// <summary>
        /// Either Continuous, with no time window, or a window with StartTime and FinishTime. The
        /// poll loop replaces it with the next window once the current one has passed.
        /// </summary>
        Schedule _currentSchedule;

        #endregion


        #region proeprties
        public string BinaryDataDirPath { get; set; }

        public string LocalCacheDataDirPath { get; set; }

        /// <summary>
        /// Cap on concurrently started jobs. The poll loop stops starting jobs when the running
        /// count reaches it, so a value of 0 starts none.
        /// </summary>
        public int MaximumConcurrentJobs { get; set; }

        #endregion



        #region constructors

        /// <summary>
        /// Loads the saved schedule, logs which kind it is, and starts the poll thread immediately.
        /// Jobs copy BinaryDataDirPath and LocalCacheDataDirPath when they are created, so those
        /// must be set before the first AddNewDownloadJob.
        /// </summary>
        public VideoDownloadManager(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            _successfulCountLock = new object();
            _accessLocker = new object();

            _downloadJobs = new Dictionary<int, VideoDownloadJob>();

            _currentSchedule = SchedulerUtility.LoadSchedule(ScheduleApplicationName.ElvaRiaLC_DownloadManager);

            if (_currentSchedule.ScheduleOption == ScheduleType.Continuous)
            {
                Logger.Log(null, "No schedule is configured for local cache download.", "{414D852E-5152-4406-8172-16588A2A3D2D}");
            }
            else
            {
                Logger.Log(null, string.Format("A nightly schedule is successfully loaded (Start Time: {0}; End Time: {1})", _currentSchedule.StartTime, _currentSchedule.FinishTime), "{92313A96-0669-4BE6-91DC-CAD040CCF15B}");
            }

            // Starts the poll loop at once; it runs until StopDownloadManager sets _stopping.
            _downloadManagerThread = new Thread(PerformDownloadTask);
            _downloadManagerThread.Start();
        }

        ~VideoDownloadManager()
        {
            Dispose(false);
        }

        #endregion


        #region methods

        #region IDisposable methods

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Stops the manager before disposing the container, so no job is left running as services
        /// go away. Each step's exceptions are swallowed, and the flag turns repeat calls into
        /// no-ops.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    this.StopDownloadManager();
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

        #endregion


        #region IServiceProvider methods

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        #endregion


        /// <summary>
        /// Queues a job for the node's video unless the manager is stopping, the node is null, or a
        /// job with that Id already exists. In the duplicate case the node's display is still reset
        /// to pending below. The retry flag and the video's ErrorOut only decide whether
        /// _totalDownloads grows, so a video retried after an error is not counted twice.
        /// </summary>
        public void AddNewDownloadJob(LibraryVideoNodeViewModel vnViewModel, bool retry = false)
        {
            if (_stopping) return;

            if (vnViewModel == null) return;

            // The node's data must be a LibraryVideo, or the cast throws.
            LibraryVideo videoToDownload = (LibraryVideo)vnViewModel.LibraryTreeNodeBaseData;

            lock (_accessLocker)
            {
                if (!_downloadJobs.ContainsKey(videoToDownload.Id))
                {
                    VideoDownloadJob job = this.CreateNewDownloadJob(vnViewModel);

                    _downloadJobs.Add(videoToDownload.Id, job);

                    // Example: three fresh videos raise the total to 3. Retrying one of them after
                    // an abort leaves it at 3.
                    if (!retry && !videoToDownload.ErrorOut)
                    {
                        _totalDownloads ++;
                    }
                }
            }

            // The message tells whether the job starts as soon as a slot is free or waits for the
            // nightly window.
            if (_currentSchedule.ScheduleOption == ScheduleType.Continuous)
            {
                vnViewModel.Message = "Pending";
            }
            else
            {
                vnViewModel.Message = "Download Scheduled";
            }

            vnViewModel.ErrorMessage = string.Empty;

            vnViewModel.CancelIconVisibility = Visibility.Visible;
            vnViewModel.DownloadIconVisibility = Visibility.Collapsed;
            vnViewModel.RetryVisibility = Visibility.Collapsed;

            vnViewModel.IsSelectOptionEnabled = false;
        }

        /// <summary>
        /// Cancels one job. A queued job is marked ended and its node reset directly, so the poll
        /// loop removes it on its next pass. A job in any other state is set to Cancelling and
        /// stopped, and any node reset then comes from the job's event handlers.
        /// </summary>
        public void CancelJob(LibraryVideoNodeViewModel videoNodeViewModel)
        {
            if (_stopping) return;
            if (videoNodeViewModel == null) return;

            LibraryVideo videoToCancel = (LibraryVideo)videoNodeViewModel.LibraryTreeNodeBaseData;

            lock (_accessLocker)
            {
                VideoDownloadJob cancellingJob;
                // An Id that has no job is logged and ignored, and the total stays unchanged.
                if (!_downloadJobs.TryGetValue(videoToCancel.Id, out cancellingJob))
                {
                    Logger.Log(null, string.Format("Unable to cancel the download task as the content cannot be located in the download queue (Content ID: {0})", videoToCancel.Id), "{56CC9231-5B23-40E5-B6D0-1BA3B3CDDEBD}");

                    return;
                }

                // Lowered before the state check, so both branches shrink the progress denominator
                // by one.
                _totalDownloads--;

                if (cancellingJob.CurrentState == JobState.Queued)
                {
                    cancellingJob.JobEnded = true;
                    cancellingJob.VideoNodeVM.Message = string.Empty;
                    cancellingJob.VideoNodeVM.ErrorMessage = string.Empty;
                    cancellingJob.VideoNodeVM.Progress = 0;
                    cancellingJob.VideoNodeVM.ProgressVisibility = Visibility.Collapsed;
                    cancellingJob.VideoNodeVM.RetryVisibility = Visibility.Collapsed;
                    cancellingJob.VideoNodeVM.DownloadIconVisibility = Visibility.Collapsed;
                    cancellingJob.VideoNodeVM.CancelIconVisibility = Visibility.Collapsed;
                    cancellingJob.VideoNodeVM.IsChecked = false;
                    cancellingJob.VideoNodeVM.IsSelectOptionEnabled = true;
                }
                else
                {
                    cancellingJob.CurrentState = JobState.Cancelling;
                    cancellingJob.Stop();
                }
            }
        }

        /// <summary>
        /// Applies CancelJob's two-way handling to every job under one lock: queued jobs are reset
        /// directly, and all others are set to Cancelling and stopped. The total is then reduced by
        /// the whole job count, so 5 jobs and a total of 5 leave 0. Exceptions are logged, not
        /// thrown.
        /// </summary>
        public void CancelAllJobs()
        {
            try
            {
                lock (_accessLocker)
                {
                    foreach (VideoDownloadJob queuedJob in _downloadJobs.Values.Where(j => (j.CurrentState == JobState.Queued)))
                    {
                        queuedJob.JobEnded = true;
                        queuedJob.VideoNodeVM.Message = string.Empty;
                        queuedJob.VideoNodeVM.ErrorMessage = string.Empty;
                        queuedJob.VideoNodeVM.Progress = 0;
                        queuedJob.VideoNodeVM.ProgressVisibility = Visibility.Collapsed;
                        queuedJob.VideoNodeVM.RetryVisibility = Visibility.Collapsed;
                        queuedJob.VideoNodeVM.DownloadIconVisibility = Visibility.Collapsed;
                        queuedJob.VideoNodeVM.CancelIconVisibility = Visibility.Collapsed;
                        queuedJob.VideoNodeVM.IsChecked = false;
                        queuedJob.VideoNodeVM.IsSelectOptionEnabled = true;
                    }

                    foreach (VideoDownloadJob downloadJob in _downloadJobs.Values.Where(j => (j.CurrentState != JobState.Queued)))
                    {
                        downloadJob.CurrentState = JobState.Cancelling;
                        downloadJob.Stop();
                    }

                    _totalDownloads -= _downloadJobs.Count();
                }
            }
            catch (Exception ex)
            {
                Logger.Log(ex, null, "{68629BF5-C448-40C4-A313-1CB2FF920CE3}");
            }
        }

        /// <summary>
        /// Falls back to Continuous when no schedule is loaded.
        /// </summary>
        public ScheduleType GetCurrentScheduleType()
        {
            if (_currentSchedule != null)
            {
                return _currentSchedule.ScheduleOption;
            }

            return ScheduleType.Continuous;
        }

        /// <summary>
        /// Builds a fresh schedule for the chosen type, saves it through SchedulerUtility, and
        /// swaps it in. The poll loop uses the new schedule on its next pass. Queued jobs are then
        /// relabelled to match.
        /// </summary>
        public void UpdateSchedule(ScheduleType newScheduleOption)
        {
            Schedule newSchedule = SchedulerUtility.InitializeSchedule(newScheduleOption);

            SchedulerUtility.UpdateSchedule(ScheduleApplicationName.ElvaRiaLC_DownloadManager, newSchedule);

            _currentSchedule = newSchedule;

            UpdateDownloadStatusMessage(newScheduleOption);
        }

        /// <summary>
        /// Only queued jobs are relabelled, so running jobs keep their progress text. An unknown
        /// schedule type leaves the message empty and is logged.
        /// </summary>
        private void UpdateDownloadStatusMessage(ScheduleType scheduleType)
        {
            lock (_accessLocker)
            {
                foreach (VideoDownloadJob job in _downloadJobs.Values.Where(j => (j.CurrentState == JobState.Queued)))
                {
                    job.VideoNodeVM.Message = string.Empty;
                    switch (scheduleType)
                    {
                        case ScheduleType.Continuous:
                            job.VideoNodeVM.Message = "Pending";
                            break;

                        case ScheduleType.Nightly:
                            job.VideoNodeVM.Message = "Download Scheduled";
                            break;

                        default:
                            Logger.Log(null, string.Format("Unable to update the download status message due to unknown schedule: {0}", scheduleType), "{114F9E87-9CD0-4037-AF78-3635ACA88100}");
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Sets the stop flag and gives the poll thread 1.5 seconds to leave its loop before
        /// aborting it. It then stops and disposes all jobs and deletes the shared temporary
        /// download directory. The join comes first so that the loop is no longer walking the
        /// dictionary while StopAllJobs clears it.
        /// </summary>
        private void StopDownloadManager()
        {
            _stopping = true;

            if (!_downloadManagerThread.Join(1500))
            {
                _downloadManagerThread.Abort();
            }

            this.StopAllJobs();

            VideoDownloadJob.DeleteTempCacheDownloadDirectory();
        }

        /// <summary>
        /// Poll loop: each pass decides whether the schedule allows starting jobs and removes ended
        /// jobs. When starting is allowed it starts queued jobs until MaximumConcurrentJobs are
        /// running, then sleeps 150 ms.
        /// </summary>
        private void PerformDownloadTask()
        {
            bool taskIsExecutable = true;

            while (!_stopping)
            {
                if (_currentSchedule.ScheduleOption == ScheduleType.Continuous)
                {
                    taskIsExecutable = true;
                }
                else
                {
                    DateTime now = DateTime.Now;
                    // Removes the seconds component before comparing with the window; milliseconds
                    // are left in place.
                    now = now.AddSeconds(-now.Second);

                    if ((now < _currentSchedule.StartTime) || (now > _currentSchedule.FinishTime))
                    {
                        taskIsExecutable = false;

                        // Only a window that has passed advances the schedule; before StartTime
                        // the loop just waits. The next window comes from SchedulerUtility for the
                        // same schedule type.
                        if (now > _currentSchedule.FinishTime)
                        {
                            _currentSchedule = SchedulerUtility.GetNextSchedule(_currentSchedule.ScheduleOption);

                            Logger.Log(null, string.Format("A nightly schedule is set for the next run (Start Time: {0}; End Time: {1})", _currentSchedule.StartTime, _currentSchedule.FinishTime), "{2B135164-AD34-4466-B7F4-85C690FF8342}");
                        }
                    }
                    else
                    {
                        taskIsExecutable = true;
                    }
                }

                lock (_accessLocker)
                {
                    if (_downloadJobs.Count > 0)
                    {
                        // ToList snapshots the values, so removing entries from the dictionary
                        // inside the loop does not disturb the enumeration. The lazy Where runs
                        // over that copy each time it is counted or iterated.
                        IEnumerable<VideoDownloadJob> endedJobforClear = _downloadJobs.Values.ToList().Where(job => { return job.JobEnded; });

                        if ((endedJobforClear != null) && (endedJobforClear.Count() > 0))
                        {
                            foreach (VideoDownloadJob endedJob in endedJobforClear)
                            {
                                if (endedJob != null)
                                {
                                    LibraryVideo video = (LibraryVideo)endedJob.VideoNodeVM.LibraryTreeNodeBaseData;
                                    // The key is the job's node video Id, the same key
                                    // AddNewDownloadJob used.
                                    _downloadJobs.Remove(video.Id);

                                    // Only started jobs hold a running slot, so a queued job
                                    // cancelled before it started frees none. The floor keeps the
                                    // count from going below zero.
                                    if (endedJob.JobHasStarted)
                                    {
                                        _currentRunningJobCount--;
                                        if (_currentRunningJobCount < 0) _currentRunningJobCount = 0;
                                    }

                                    endedJob.Dispose();
                                }
                            }

                            // Runs once for each pass that removed at least one job, refreshing
                            // the control panel count and summary.
                            this.UpdateControlPanelDisplay();
                        }

                        // Outside the schedule window the loop still clears ended jobs but starts
                        // nothing. Monitor.Wait releases the lock for up to 150 ms, and continue
                        // skips the sleep below.
                        if (!taskIsExecutable)
                        {
                            Monitor.Wait(_accessLocker, 150);
                            continue;
                        }

                        // HasFlag(Queued) matches any state value containing the Queued bit; among
                        // the single values in JobState only Queued itself has it.
                        IEnumerable<VideoDownloadJob> pendingJobs = _downloadJobs.Values.ToList().Where(job => { return job.CurrentState.HasFlag(JobState.Queued); });

                        if ((pendingJobs != null) && (pendingJobs.Count() > 0))
                        {
                            foreach (VideoDownloadJob job in pendingJobs)
                            {
                                // Example: with a cap of 2, one job running and three queued, one
                                // more is started and the other two wait for a later pass.
                                if (_currentRunningJobCount >= MaximumConcurrentJobs)
                                    break;

                                // Jobs are started while _accessLocker is held. Each start also
                                // refreshes the control panel, which takes the same lock again;
                                // this works because Monitor locks are reentrant on the same
                                // thread.
                                job.Start();
                                job.JobHasStarted = true;
                                _currentRunningJobCount++;

                                UpdateControlPanelDisplay();
                            }
                        }
                    }
                }

                Thread.Sleep(150);
            }
        }

        /// <summary>
        /// Builds a queued job carrying the root paths and the node view model. It subscribes the
        /// manager's handlers to the job's four events so outcomes flow back into the node and the
        /// counters. It returns null when the manager is stopping.
        /// </summary>
        private VideoDownloadJob CreateNewDownloadJob(LibraryVideoNodeViewModel videoNodeViewModel)
        {
            if (_stopping)
                return null;

            VideoDownloadJob job = new VideoDownloadJob(this)
            {
                BinaryDataRootPath = this.BinaryDataDirPath,
                LocalCacheDataRootPath = this.LocalCacheDataDirPath,
                VideoNodeVM = videoNodeViewModel,
                CurrentState = JobState.Queued
            };

            job.DownloadStarted += DownloadJob_JobStarted;
            job.DownloadAborted += DownloadJob_JobAborted;
            job.DownloadCompleted += DownloadJob_JobCompleted;
            job.DownloadCancelled += DownloadJob_JobCancelled;

            return job;
        }

        /// <summary>
        /// Stops and disposes every job, then empties the dictionary. It is called only from
        /// StopDownloadManager, after the poll thread has ended or been aborted.
        /// </summary>
        private void StopAllJobs()
        {
            if (_downloadJobs.Count > 0)
            {
                foreach (KeyValuePair<int, VideoDownloadJob> item in _downloadJobs)
                {
                    item.Value.Stop();
                    item.Value.Dispose();
                }

                _downloadJobs.Clear();
            }
        }

        /// <summary>
        /// Reads the job count under _accessLocker and the counters under _successfulCountLock,
        /// then passes both to LibraryContentViewModelController. For example, 2 successes out of 5
        /// reads "Downloads in progress - 2/5 successfully processed". Exceptions are logged.
        /// </summary>
        private void UpdateControlPanelDisplay()
        {
            int jobsCount = -1;

            try
            {
                lock (_accessLocker)
                {
                    jobsCount = _downloadJobs.Count();
                }
                IViewModelController vmController = this.GetService<LibraryContentViewModelController>();
                ((LibraryContentViewModelController)vmController).UpdateControlPanelView(false, jobsCount);

                string strProgress = string.Empty;

                lock (_successfulCountLock)
                {
                    strProgress = string.Format("Downloads in progress - {0}/{1} successfully processed", _successfulDownloads, _totalDownloads);
                }

                ((LibraryContentViewModelController)vmController).UpdateControlPanelSummaryMessage(strProgress);
            }
            catch (Exception ex)
            {
                Logger.Log(ex, null, "{A9BD480A-A64F-4CAD-83B8-1BAB68491D31}");
            }
        }

        #endregion


        #region ejob event handlers

        private void DownloadJob_JobStarted(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Marks the video as errored so a later retry is not added to the total again, and ends
        /// the job so the poll loop removes it. It shows the message with a retry option, using
        /// "Unknown error" when the message is empty, and logs any attached exception.
        /// </summary>
        private void DownloadJob_JobAborted(object sender, JobAbortedEventArgs e)
        {
            string errMsg = "Unknown error";
            try
            {
                if (!string.IsNullOrEmpty(e.Message)) 
                    errMsg = e.Message;

                VideoDownloadJob job = (VideoDownloadJob)sender;
                if (job != null)
                {
                    ((LibraryVideo)job.VideoNodeVM.LibraryTreeNodeBaseData).ErrorOut = true;

                    job.JobEnded = true;
                    job.VideoNodeVM.Message = string.Empty;
                    job.VideoNodeVM.ErrorMessage = errMsg;
                    job.VideoNodeVM.RetryVisibility = Visibility.Visible;
                    job.VideoNodeVM.CancelIconVisibility = Visibility.Collapsed;
                    job.VideoNodeVM.DownloadIconVisibility = Visibility.Collapsed;
                    job.VideoNodeVM.ProgressVisibility = Visibility.Collapsed;
                    job.VideoNodeVM.Progress = 0;
                    job.VideoNodeVM.IsSelectOptionEnabled = true;

                }
                if (e.Exception != null)
                {
                    Logger.Log(e.Exception, null, "{5406F73D-D122-4F7E-A901-C52DF52139D5}");
                }

            }
            catch (Exception ex)
            {
                Logger.Log(ex, null, "{595ED56F-88B7-4D60-AE4F-7E13825094BC}");
            }
        }

        /// <summary>
        /// Marks the video downloaded and shows whether a download was needed or the cache files
        /// already existed. It makes the node uncheckable, ends the job for removal, and counts one
        /// success under its lock.
        /// </summary>
        private void DownloadJob_JobCompleted(object sender, JobCompletedEventArgs e)
        {
            try
            {
                VideoDownloadJob job = (VideoDownloadJob)sender;
                if (job != null)
                {
                    ((LibraryVideo)job.VideoNodeVM.LibraryTreeNodeBaseData).Downloaded = true;
                    ((LibraryVideo)job.VideoNodeVM.LibraryTreeNodeBaseData).ErrorOut = true;

                    if (e.IsDownloadRequired)
                    {
                        job.VideoNodeVM.Message = "Download completed";
                    }
                    else
                    {
                        job.VideoNodeVM.Message = "Local Cache files already exist";
                    }

                    job.VideoNodeVM.ErrorMessage = string.Empty;
                    job.VideoNodeVM.CancelIconVisibility = Visibility.Collapsed;
                    job.VideoNodeVM.DownloadIconVisibility = Visibility.Collapsed;
                    job.VideoNodeVM.ProgressVisibility = Visibility.Collapsed;
                    job.VideoNodeVM.IsChecked = false;
                    job.VideoNodeVM.IsCheckable = false;
                    job.JobEnded = true;

                    lock (_successfulCountLock)
                    {
                        _successfulDownloads++;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Log(ex, null, "{EC00A0B9-408B-4AD3-87B8-1EA4C48E6563}");
            }
        }

        /// <summary>
        /// Clears the video's error flag and resets the node so it can be selected again. It ends
        /// the job so the poll loop removes it and logs the cancelled title.
        /// </summary>
        private void DownloadJob_JobCancelled(object sender, EventArgs e)
        {
            try
            {
                VideoDownloadJob job = (VideoDownloadJob)sender;
                if (job != null)
                {
                    ((LibraryVideo)job.VideoNodeVM.LibraryTreeNodeBaseData).ErrorOut = false;

                    job.VideoNodeVM.Message = string.Empty;
                    job.VideoNodeVM.ErrorMessage = string.Empty;
                    job.VideoNodeVM.Progress = 0;
                    job.VideoNodeVM.ProgressVisibility = Visibility.Collapsed;

                    job.VideoNodeVM.CancelIconVisibility = Visibility.Collapsed;
                    job.VideoNodeVM.RetryVisibility = Visibility.Collapsed;
                    job.VideoNodeVM.DownloadIconVisibility = Visibility.Collapsed;
                    job.VideoNodeVM.IsChecked = false;

                    job.VideoNodeVM.IsSelectOptionEnabled = true;

                    job.JobEnded = true;

                    Logger.Log(null, string.Format("Cache download operation was cancelled by user (Content Title: {0})", ((LibraryVideo)job.VideoNodeVM.LibraryTreeNodeBaseData).Title), "{DACD11F6-7D54-4CE6-8AC4-DBCEC47A5014}");
                }
            }
            catch (Exception ex)
            {
                Logger.Log(ex, null, "{6F19A501-88B8-4DFD-A4B3-EF80A16C7915}");
            }

        }

        #endregion

    }
}
