/*
 * Estimates the remaining time of a file search and pushes it into a view model. Each LastResult
 * change on the shared FileSearchProgress parses a chapter id from the found file's name and
 * closes the previous chapter's span in chapterTimeSpentList. It opens a new span for the found
 * chapter and multiplies the average ticks per unit of size by the size still left in this and
 * later records. SearchState changes reset or zero the estimate instead. Nothing is reported until
 * GetViewModel has created the view model.
 */
namespace ElvaRia.Upload.Accelerate.Wpf.ViewModelControllers {
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Linq;
    using System.Windows;

    using ElvaRia.Upload.Accelerate.DataContracts;
    using ElvaRia.Upload.Accelerate.UiLogic;
    using ElvaRia.Upload.Accelerate.Wpf.Models;
    using ElvaRia.Upload.Accelerate.Wpf.Helper;
    using ElvaRia.Upload.Accelerate.Wpf.ViewModels;
    using ElvaRia.Upload.Components;

    using MahApps.Metro.Controls;

    internal class TimeInfoViewModelController : IDisposable, IServiceProvider {
        #region Fields

        /// <summary>
        /// The disposed.
        /// </summary>
        private bool disposed;

        /// <summary>
        /// The services.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// The access lock.
        /// </summary>
        private object accessLock;

        /// <summary>
        /// The view model.
        /// </summary>
        private TimeInfoViewModel viewModel;

        /// <summary>
        /// Chapter whose span is currently open; 0 until the first chapter is seen, which is how
        /// UpdateChapterTimeSpent tells the first call apart.
        /// </summary>
        private int lastChapterId;

        /// <summary>
        /// Spans must be longer than this, set to 10 seconds in the constructor, to count toward
        /// the average.
        /// </summary>
        private TimeSpan minimumTimeSpent;

        /// <summary>
        /// Keyed by chapter id; an entry with only StartTime is still running, one with an EndTime
        /// is finished.
        /// </summary>
        private Dictionary<int, TimeSpanInfo> chapterTimeSpentList;

        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// Initializes a new instance of the <see cref="TimeInfoViewModelController"/> class.
        /// </summary>
        /// <param name="parentProvider">
        /// The parent provider.
        /// </param>
        public TimeInfoViewModelController(IServiceProvider parentProvider) {
            this.services = new ServiceContainer(parentProvider);
            this.accessLock = new object();
            
            this.minimumTimeSpent = new TimeSpan(0, 0, 10);
            
            this.chapterTimeSpentList = new Dictionary<int, TimeSpanInfo>();

            // If the provider has no search progress, no events are subscribed and the estimate is
            // never computed.
            var searchProgress = this.GetService<FileSearchProgress>();
            if (searchProgress != null) {
                searchProgress.PropertyChanged += this.searchProgress_PropertyChanged;
            }
        }

        /// <summary>
        /// Finalizes an instance of the <see cref="TimeInfoViewModelController"/> class. 
        ///    Releases unmanaged resources.
        /// </summary>
        ~TimeInfoViewModelController() {
            this.Dispose(false);
        }

        #endregion

        #region Public Methods and Operators

        /// <summary>
        /// The dispose.
        /// </summary>
        public void Dispose() {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The dispose.
        /// </summary>
        /// <param name="disposing">
        /// The disposing.
        /// </param>
        protected virtual void Dispose(bool disposing) {
            if (this.disposed) {
                return;
            }

            // The event is detached only on an explicit Dispose, not from the finalizer; any
            // exception is swallowed and the instance is still marked disposed, so a second call
            // does nothing.
            try {
                if (disposing) {
                    var searchProgress = this.GetService<FileSearchProgress>();
                    if (searchProgress != null) {
                        searchProgress.PropertyChanged -= this.searchProgress_PropertyChanged;
                    }
                }
                this.services.Dispose();
            }
            catch {
            }

            this.disposed = true;
        }

        /// <summary>
        /// The get service.
        /// </summary>
        /// <param name="serviceType">
        /// The service type.
        /// </param>
        /// <returns>
        /// The <see cref="T:object"/>.
        /// </returns>
        object IServiceProvider.GetService(Type serviceType) {
            return this.services == null ? null : this.services.GetService(serviceType);
        }

        /// <summary>
        /// The get view model.
        /// </summary>
        /// <returns>
        /// The <see cref="LibraryViewModel"/>.
        /// </returns>
        public LibraryViewModel GetViewModel() {
            // Double-checked locking on accessLock creates the view model once even if callers
            // race; until this runs, the progress handler ignores every event.
            if (this.viewModel == null) {
                lock (this.accessLock) {
                    if (this.viewModel == null) {
                        this.viewModel = new TimeInfoViewModel();
                    }
                }
            }

            return this.viewModel;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Opens a span for chapterId and closes the previous one; repeated calls with the current
        /// chapter change nothing.
        /// </summary>
        private void UpdateChapterTimeSpent(int chapterId)
        {
            lock (this.chapterTimeSpentList)
            {
                // First chapter seen: only a start time is recorded, no span is closed, and the
                // displayed estimate is set to TimeSpan.MinValue.
                if (this.lastChapterId <= 0)
                {
                    // record a new item
                    DateTime now = DateTime.UtcNow;

                    TimeSpanInfo timeSpent = new TimeSpanInfo();
                    timeSpent.StartTime = now;

                    this.chapterTimeSpentList.Add(chapterId, timeSpent);

                    // store this id for further usage
                    this.lastChapterId = chapterId;

                    DispatchUtil.Dispatch(() => { this.viewModel.TimeRemained = TimeSpan.MinValue; });
                    
                    return;
                }

                if (this.lastChapterId != chapterId) {
                    // finish last time span
                    DateTime now = DateTime.UtcNow;

                    if (this.chapterTimeSpentList.ContainsKey(this.lastChapterId))
                    {
                        this.chapterTimeSpentList[this.lastChapterId].EndTime = now;
                    }

                    // record a new item
                    TimeSpanInfo timeSpent = new TimeSpanInfo();

                    timeSpent.StartTime = now;

                    // Add throws if the chapter id already has an entry, for example returning to
                    // chapter 7 after 8; the search handler's catch swallows it, leaving chapter 8
                    // closed and lastChapterId still 8.
                    this.chapterTimeSpentList.Add(chapterId, timeSpent);

                    // store this id for further usage
                    this.lastChapterId = chapterId;
                }
            }
        }

        /// <summary>
        /// Chapter ids come from the file name without extension: "12.xml" in any folder gives 12,
        /// while a non-numeric name gives 0, which the caller rejects.
        /// </summary>
        private int GetChapterId(string filePath)
        {
            int id = 0;
            int.TryParse(System.IO.Path.GetFileNameWithoutExtension(filePath), out id);

            return id;
        }

        private int GetRecordId(int chapterId) {
            ILibraryInfoManager libraryInfoManager = this.GetService<ILibraryInfoManager>();

            return libraryInfoManager.GetRecordId(chapterId);
        }

        /// <summary>
        /// Returns a total size, not a count: chapters of records with an id at or above recordId,
        /// minus those whose span has an end time. Example: chapters of sizes 100, 200 and 300 in
        /// records 4 and 5, recordId 4, with the 100 chapter finished, give 600 - 100 = 500.
        /// </summary>
        private long GetNumberOfChapterSizeRemained(int recordId) {
            var libraryInfoManager = this.GetService<ILibraryInfoManager>();
            var recordIds = libraryInfoManager.GetRecordIds();
            var chapters = libraryInfoManager.GetChapters();

            var recordChapters = from r in recordIds where r >= recordId join chapter in chapters on r equals chapter.Value.Record.Id
                    select new { ChapterId = chapter.Key, chapter.Value.Size, RecordId = r };

            // Only spans with an EndTime count as finished, so the chapter currently open is still
            // included in the remaining size.
            var finishedChapterSpans = from chapterByRecord in recordChapters join touchedChapterId in this.chapterTimeSpentList on chapterByRecord.ChapterId equals touchedChapterId.Key where touchedChapterId.Value != null && touchedChapterId.Value.EndTime.HasValue select new { chapterByRecord, touchedChapterId };

            var finishedChapters = from c in finishedChapterSpans select new { c.chapterByRecord.ChapterId, c.chapterByRecord.Size };
            
            // recordChapters is enumerated twice. An empty query sums to 0.
            return recordChapters.Sum(c => c.Size) - finishedChapters.Sum(c => c.Size);
        }

        /// <summary>
        /// Average ticks per unit of size over finished chapters. Example: spans of 20 s and 40 s
        /// (600,000,000 ticks together) on chapters of size 100 and 200 give 600,000,000 / 300 =
        /// 2,000,000 ticks, 0.2 s per unit.
        /// </summary>
        private TimeSpan GetAverageChapterTimeSpent()
        {
            var libraryInfoManager = this.GetService<ILibraryInfoManager>();
            libraryInfoManager.GetRecordIds();

            var chapters = libraryInfoManager.GetChapters();

            // StartTime is set on every entry when it is added, so only EndTime needs a check;
            // spans of 10 seconds or less are left out of both the time and the size totals.
            var finishedTimeSpans = from chapterTimeSpent in this.chapterTimeSpentList where chapterTimeSpent.Value != null && chapterTimeSpent.Value.EndTime.HasValue && (chapterTimeSpent.Value.EndTime.Value - chapterTimeSpent.Value.StartTime.Value) > this.minimumTimeSpent select new { Id = chapterTimeSpent.Key, TimeSpent = chapterTimeSpent.Value.EndTime.Value - chapterTimeSpent.Value.StartTime.Value };

            var finishedChapterSizes = from chapterTimeSpent in finishedTimeSpans join chapterInfo in chapters on chapterTimeSpent.Id equals chapterInfo.Key select new { chapterInfo.Key, chapterInfo.Value.Size };

            var sumSize = finishedChapterSizes.Sum(c => c.Size);

            // With no qualifying finished chapter, or sizes summing to zero, a zero average is
            // returned, which also keeps the division below from dividing by zero.
            if (sumSize <= 0) {
                return default(TimeSpan);
            }

            long divideResult = finishedTimeSpans.Sum(t => t.TimeSpent.Ticks) / sumSize;

            return new TimeSpan(divideResult);
        }

        #endregion

        #region Event Handling

        /// <summary>
        /// Events are ignored until GetViewModel has run, and any exception from the updates,
        /// including a failed Dictionary.Add, is swallowed.
        /// </summary>
        private void searchProgress_PropertyChanged(object sender, PropertyChangedEventArgs e) {
            if (this.viewModel != null) {
                try {
                    var searchProgress = (FileSearchProgress)sender;
                    if (e.PropertyName == "LastResult") {
                        this.UpdateSearchProgressByLastResult(searchProgress);
                    }
                    else if (e.PropertyName == "SearchState") {
                        this.UpdateSearchProgressBySearchState(searchProgress);
                    }
                }
                catch {
                    // Ignore...
                }
            }
        }

        private void UpdateSearchProgressByLastResult(FileSearchProgress searchProgress)  
        {
            RepositoryFileInfo lastResult = searchProgress.LastResult;
            if (lastResult != null) {
                int chapterId = this.GetChapterId(lastResult.FilePath);
                // File names that are not positive integers produce no update at all, not even a
                // closed span.
                if (chapterId <= 0) {
                    return;
                }

                // 1, time spent on each one
                this.UpdateChapterTimeSpent(chapterId);

                // 2, get remained size of files
                int recordId = this.GetRecordId(chapterId);
                // The span is already updated at this point; only the estimate is skipped when the
                // library manager reports no positive record id.
                if (recordId <= 0) {
                    return;
                }

                long remainedChapterSize = this.GetNumberOfChapterSizeRemained(recordId);

                // 3, average time spent on each one size
                TimeSpan averageTimeSpent = this.GetAverageChapterTimeSpent();

                // Remaining time is ticks per unit times remaining size: 2,000,000 ticks × 500 =
                // 1,000,000,000 ticks, or 100 seconds. A zero average, as before any chapter has
                // finished past the minimum, shows zero.
                DispatchUtil.Dispatch(() => { this.viewModel.TimeRemained = new TimeSpan(averageTimeSpent.Ticks * remainedChapterSize); });
            }
        }
        
        /// <summary>
        /// Maps the search state to a displayed estimate; states not listed leave the current value
        /// as it is.
        /// </summary>
        private void UpdateSearchProgressBySearchState(FileSearchProgress searchProgress)
        {
            bool updateRemainedTime = false;
            // Uninitialized and Started keep this TimeSpan.MinValue, the same value shown when the
            // first chapter begins; the paused and completed states show zero.
            TimeSpan timeRemained = TimeSpan.MinValue;

            FileSearchStates searchState = searchProgress.SearchState;
            switch (searchState)
            {
                case FileSearchStates.Uninitialized:
                    updateRemainedTime = true;
                    break;

                case FileSearchStates.Started:
                    updateRemainedTime = true;
                    break;

                case FileSearchStates.Paused:
                    updateRemainedTime = true;
                    timeRemained = new TimeSpan(0);
                    break;

                case FileSearchStates.Completed:
                    updateRemainedTime = true;
                    timeRemained = new TimeSpan(0);
                    break;

                case FileSearchStates.CompletedWithError:
                    updateRemainedTime = true;
                    timeRemained = new TimeSpan(0);
                    break;

                default:
                    break;
            }

            if (updateRemainedTime) {
                DispatchUtil.Dispatch(() => { this.viewModel.TimeRemained = timeRemained; });
            }
        }

        #endregion
    }
}
