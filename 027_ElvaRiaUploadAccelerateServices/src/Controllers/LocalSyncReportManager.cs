/*
 * Keeps sync reports in memory and answers which records are finished.
 * ISyncReportManager.SaveReport resolves each report's chapter to its record through the
 * ILibraryInfoManager from the service container. It appends the report to per-record and
 * per-chapter lists, then updates a RecordCompletedInfo tree (record, then resolution, then
 * chapter) holding synced and archived flags. Queries copy report lists or count records whose
 * tree says synced and archived. Every ISyncReportManager member runs inside
 * AccessSharedResources, a busy-wait lock on accessLock, so the dictionaries are only touched by
 * one thread at a time.
 */
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components;
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using System.Threading;

namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
    /// <summary>
    /// Also acts as an IServiceProvider by delegating to its own ServiceContainer, which is how
    /// GetService&lt;ILibraryInfoManager&gt; calls below find the library manager.
    /// </summary>
    internal class LocalSyncReportManager : IDisposable, IServiceProvider, ISyncReportManager
    {
        /// <summary>
        /// Completion state for one record. Holds one ResolutionCompleteInfo per resolution
        /// reported so far, each built from the same fixed chapter list. Sync needs every seen
        /// resolution fully synced, while Archived looks only at the highest resolution seen.
        /// </summary>
        private class RecordCompletedInfo
        {
            public int ID { get {return recordId;} }
            public bool Sync { get {bool sync = AreAllChapterSync();return sync;} }
            public bool Archived { get {bool archived = AreAllChapterArchived();return archived;} }

            private int recordId;
            private FileResolutions cacheResolution;
            private Dictionary<FileResolutions, ResolutionCompleteInfo> resolutionCompletedList;
            private List<int> chapterIdList;

            public RecordCompletedInfo(int recordId, List<int> chapterIds)
            {
                this.recordId = recordId;
                // The list is copied, so the chapter set is frozen at construction and later
                // changes to the caller's list have no effect.
                chapterIdList = new List<int>(chapterIds);
                cacheResolution = FileResolutions.None;
                resolutionCompletedList = new Dictionary<FileResolutions, ResolutionCompleteInfo>();
            }

            public void UpdateChapterCompletedStatus(SyncReport report)
            {
                FileResolutions resolution = report.Resolution;
                // Must run before the lookup below, which would throw KeyNotFoundException for a
                // resolution without an entry.
                SetFileResolution(resolution);

                ResolutionCompleteInfo info = resolutionCompletedList[resolution];
                info.UpdateChapterCompletedStatus(report);
            }

            private void SetFileResolution(FileResolutions resolution)
            {
                if (resolutionCompletedList.ContainsKey(resolution))
                {
                    return;
                }

                resolutionCompletedList.Add(resolution, new ResolutionCompleteInfo(resolution, chapterIdList));

                // Enum comparison uses the underlying numeric values, so cacheResolution ends up
                // as the largest resolution reported for this record.
                if (resolution > cacheResolution)
                {
                    cacheResolution = resolution;
                }
            }

            private bool AreAllChapterSync()
            {
                // With no resolutions yet this returns true, but in this class an entry is always
                // added by the first UpdateChapterCompletedStatus call.
                foreach (ResolutionCompleteInfo info in resolutionCompletedList.Values)
                {
                    if (!info.Sync)
                    {
                        return false;
                    }
                }

                return true;
            }

            private bool AreAllChapterArchived()
            {
                // Only the highest resolution counts. For example, if resolutions A and B were
                // reported with B greater than A, an unarchived chapter under A does not stop the
                // record counting as archived.
                ResolutionCompleteInfo resolutionInfo = resolutionCompletedList[cacheResolution];
                if (resolutionInfo.Archived)
                {
                    return true;
                }

                return false;
            }
        }

        /// <summary>
        /// Per-resolution flags for every chapter of a record. It also keeps counts of chapters
        /// still not synced or archived, so Sync and Archived are simple zero checks.
        /// </summary>
        private class ResolutionCompleteInfo
        {
            public FileResolutions Resolution{get{return resolution;}}
            public bool Sync { get { bool sync = AreAllChapterSync(); return sync; } }
            public bool Archived { get { bool archived = AreAllChapterArchived(); return archived; } }

            private int unsyncChapterCount;
            private int unarchivedChapterCount;
            private List<ChapterCompleteInfo> chapterInfoList;
            private FileResolutions resolution;

            public ResolutionCompleteInfo(FileResolutions resolution, List<int> chapterIds)
            {
                this.resolution = resolution;
                chapterInfoList = new List<ChapterCompleteInfo>();
                foreach(int chapterId in chapterIds)
                {
                    ChapterCompleteInfo info =  new ChapterCompleteInfo() {ID = chapterId};
                    chapterInfoList.Add(info);
                }

                // With an empty chapter list both counts start at 0, so this resolution reports
                // Sync and Archived as true at once.
                unsyncChapterCount = chapterInfoList.Count;
                unarchivedChapterCount = chapterInfoList.Count;
            }

            public void UpdateChapterCompletedStatus(SyncReport report)
            {
                int chapterId = report.ChapterId;
                SyncReportTypes reportType = report.ReportType;
                // Reports lacking the Operation bit change nothing. A single report may carry both
                // Archive and Sync bits, and each is handled on its own below.
                if ((reportType & SyncReportTypes.Operation) != SyncReportTypes.Operation)
                {
                    return;
                }

                // Reports for chapters outside the frozen list are ignored.
                ChapterCompleteInfo info = chapterInfoList.FirstOrDefault(c => c.ID == chapterId);
                if (info == null)
                {
                    return;
                }

                if ((reportType & SyncReportTypes.Archive) == SyncReportTypes.Archive)
                {
                    info.Archived = true;
                    // Recounting instead of decrementing keeps the count right when the same
                    // chapter is reported archived twice.
                    unarchivedChapterCount = chapterInfoList.Where(c => c.Archived == false).Count();
                }


                if ((reportType & SyncReportTypes.Sync) == SyncReportTypes.Sync)
                {
                    info.Sync = true;
                    // Same recount approach as for archiving, so duplicate Sync reports cannot
                    // push the count below zero.
                    unsyncChapterCount = chapterInfoList.Where(c => c.Sync == false).Count();
                }
            }

            private bool AreAllChapterSync()
            {
                return (unsyncChapterCount == 0);
            }

            private bool AreAllChapterArchived()
            {
                return (unarchivedChapterCount == 0);
            }
        }

        private class ChapterCompleteInfo
        {
            public int ID { get; set; }
            public bool Sync { get; set; }
            public bool Archived { get; set; }
        }

        /// <summary>
        /// Set once Dispose has run, so the container is disposed at most once.
        /// </summary>
        private bool disposed;
        private ServiceContainer services;
        /// <summary>
        /// 0 means free and 1 means held; changed only through Interlocked calls in
        /// AccessSharedResources.
        /// </summary>
        private int accessLock;
        /// <summary>
        /// Both maps receive each report that passes the checks in SaveReportToLists: one keyed by
        /// record id, one by chapter id.
        /// </summary>
        private Dictionary<int, List<SyncReport>> recordReports;
        private Dictionary<int, List<SyncReport>> chapterReports;

        /// <summary>
        /// Keyed by record id; an entry is created on the first report for that record and is never
        /// removed.
        /// </summary>
        private Dictionary<int, RecordCompletedInfo> recordCompletedInfoList;

        #region Constructor
        public LocalSyncReportManager(IServiceProvider parentProvider)
        {
            // Services not registered here are looked up in parentProvider.
            services = new ServiceContainer(parentProvider);
            accessLock = 0;
            recordReports = new Dictionary<int,List<SyncReport>>();
            chapterReports = new Dictionary<int, List<SyncReport>>();
            
            recordCompletedInfoList = new Dictionary<int,RecordCompletedInfo>();
        }
        ~LocalSyncReportManager()
        {
            // The disposing flag is not checked in Dispose(bool), so the finalizer path also
            // disposes the container.
            Dispose(false);
        }
            
        #endregion

        #region IDisposable
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                // Exceptions from disposal are swallowed so that disposed is still set.
                try { services.Dispose(); }
                catch { }

                disposed = true;
            }
        }
        #endregion

        #region IServiceProvider
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }

            return null;
        }
        #endregion

        #region ISyncReportManager
        void ISyncReportManager.SaveReport(SyncReport report)
        {
            // Both saves run under one lock acquisition, so a reader never sees a report in the
            // lists without its completion update.
            AccessSharedResources(() =>
            {
                SaveReportToLists(report);
                SaveReportToCompletedList(report);
            }, ref accessLock);
        }

        List<SyncReport> ISyncReportManager.GetReports(int recordId)
        {
            // The lambda ignores its id argument and uses the captured recordId, which holds the
            // same value.
            List<SyncReport> reports = AccessSharedResources((id) => 
            {
                return GetReportsFromList(recordId);
            }, recordId, ref accessLock);

            return reports;
        }

        List<int> ISyncReportManager.GetCompletedRecords()
        {
            List<int> records = AccessSharedResources(() =>
            {
                return GetCompletedRecordFromCompletedList();
            }, ref accessLock);

            return records;
        }




        int ISyncReportManager.GetNumberOfCompletedRecords()
        {
            int num = AccessSharedResources(() =>
            {
                return GetNumberOfCompletedRecordFromCompletedList();
            }, ref accessLock);

            return num;
        }
        #endregion

        #region Report Save
        private void SaveReportToRecordReportList(int recordId, SyncReport report)
        {
            List<SyncReport> list = null;
            // Get-or-create: the first report for a record makes its list.
            if (!recordReports.ContainsKey(recordId))
            {
                list = new List<SyncReport>();
                recordReports.Add(recordId, list);
            }
            else
            {
                list = recordReports[recordId];
            }
            list.Add(report);
        }

        private void SaveReportToChapterReportList(int chapterId, SyncReport report)
        {
            List<SyncReport> list = null;
            if (!chapterReports.ContainsKey(chapterId))
            {
                list = new List<SyncReport>();
                chapterReports.Add(chapterId, list);
            }
            else
            {
                list = chapterReports[chapterId];
            }
            list.Add(report);        
        }

        private void SaveReportToLists(SyncReport report)
        {
            SyncReportTypes reportType = report.ReportType;
            // A None report is kept out of the lists, but SaveReport still passes it to
            // SaveReportToCompletedList.
            if (reportType == SyncReportTypes.None)
            {
                return;
            }

            int chapterId = report.ChapterId;
            ILibraryInfoManager libManager = this.GetService<ILibraryInfoManager>();
            IDictionary<int, LibraryVideoChapterInfo> chapters = libManager.GetChapters();
            if (chapters == null)
            {
                return;
            }

            // Reports for unknown chapters, or chapters without a record, are dropped without
            // error.
            if (!chapters.ContainsKey(chapterId))
            {
                return;
            }

            LibraryVideoChapterInfo chapter = chapters[chapterId];
            if (chapter.Record == null)
            {
                return;
            }

            int recordId = chapter.Record.Id;
            SaveReportToRecordReportList(recordId, report);
            SaveReportToChapterReportList(chapterId, report);
        }

        private void SaveReportToCompletedList(SyncReport report)
        {
            int chapterId = report.ChapterId;

            ILibraryInfoManager libManager = this.GetService<ILibraryInfoManager>();
            int recordId = libManager.GetRecordId(chapterId);
            // Record ids of zero or less count as no record, so nothing is tracked for the report.
            if (recordId <= 0)
            {
                return;
            }

            RecordCompletedInfo info = null;
            if (recordCompletedInfoList.ContainsKey(recordId))
            {
                info = recordCompletedInfoList[recordId];
            }
            else
            {
                // Collects every library chapter whose Record id matches. The snapshot is taken
                // only on the record's first report, so chapters added to the record later are
                // never tracked.
                List<int> chapterIds = libManager.GetChapters().Select(p => p.Value).Where(c => ((c.Record != null) && (c.Record.Id == recordId))).Select(c => c.Id).ToList();
                info = new RecordCompletedInfo(recordId, chapterIds);
                recordCompletedInfoList.Add(recordId, info);
            }

            info.UpdateChapterCompletedStatus(report);
        }



        private List<SyncReport> GetReportsFromList(int recordId)
        {
            // A new list is returned so the caller can enumerate it after the lock is released;
            // the SyncReport objects themselves are shared.
            List<SyncReport> list = new List<SyncReport>();
            if (recordReports.ContainsKey(recordId))
            {
                List<SyncReport> results = recordReports[recordId];
                list.AddRange(results);
            }

            return list;
        }

        private List<int> GetCompletedRecordFromCompletedList()
        {
            List<int> list = new List<int>();
            // A record is complete only when Sync and Archived are both true, as defined in
            // RecordCompletedInfo.
            IEnumerable<int> records = recordCompletedInfoList.Select(p => p.Value).Where(r => r.Sync && r.Archived).Select(r => r.ID);
            list.AddRange(records);

            return list;
        }

        private int GetNumberOfCompletedRecordFromCompletedList()
        {
            return recordCompletedInfoList.Select(p => p.Value).Where(r => r.Sync && r.Archived).Count();
        }
        #endregion

        #region Shared Resources Access Functions
        /// <summary>
        /// Spin lock: CompareExchange writes 1 only if the value is 0, and the loop retries with no
        /// sleep or yield until it wins. The lock is not reentrant, so calling another
        /// ISyncReportManager member from inside the delegate would spin forever.
        /// </summary>
        private void AccessSharedResources(Action action, ref int resourceLock)
        {
            bool lockRetact = false;
            try
            {
                do
                {
                    lockRetact = (Interlocked.CompareExchange(ref resourceLock, 1, 0) == 0);
                    if (lockRetact)
                    {
                        action();
                    }
                } while (!lockRetact);
            }
            finally
            {
                // The lock is released in finally even if the action throws, and only when this
                // call actually took it.
                if (lockRetact)
                {
                    Interlocked.Exchange(ref resourceLock, 0);
                }
            }
        }

        /// <summary>
        /// Same spin-lock pattern, passing para to func and returning its result.
        /// </summary>
        private R AccessSharedResources<T, R>(Func<T, R> func, T para, ref int resourceLock)
        {
            bool lockRetact = false;
            R r = default(R);
            try
            {
                do
                {
                    lockRetact = (Interlocked.CompareExchange(ref resourceLock, 1, 0) == 0);
                    if (lockRetact)
                    {
                        r = func(para);
                    }

                } while (!lockRetact);

                // r is only assigned after the lock is won, so the default(R) value is never
                // returned on a normal exit.
                return r;
            }
            finally
            {
                if(lockRetact)
                {
                    Interlocked.Exchange(ref resourceLock, 0);
                }
            }
        }

        /// <summary>
        /// Same spin-lock pattern for a delegate with no argument that returns a value.
        /// </summary>
        private R AccessSharedResources<R>(Func<R> func, ref int resourceLock)
        {
            bool lockRetact = false;
            R r = default(R);
            try
            {
                do
                {
                    lockRetact = (Interlocked.CompareExchange(ref resourceLock, 1, 0) == 0);
                    if (lockRetact)
                    {
                        r = func();
                    }
                } while (!lockRetact);

                return r;
            }
            finally
            {
                // The lock is released here whether func returned or threw.
                if(lockRetact)
                {
                    Interlocked.Exchange(ref resourceLock, 0);
                }
            }
        }
        #endregion
    }
}
