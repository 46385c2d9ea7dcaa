/*
 * Watches the library database file through an inner file-change monitor and raises its own
 * DataChanged only when the set of sync-completed records, or their video chapters, differs from
 * what was last reported. StartMonitoring builds and subscribes the inner monitor, whose events
 * land in databaseMonitor_DataChanged. That handler queries the database, compares sorted record
 * and chapter id lists with the stored ones, and notifies subscribers with the incoming stamp.
 * Public entry points share methodAccessToken, while event handling is serialized separately by
 * dataAccessToken. StopMonitoring or Dispose tears the inner monitor down.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Data;
using System.Data.OleDb;
using System.Linq;
using ElvaRiaPackageUtil;

namespace ElvaRia.Data.Local.Controllers.DataChangeMonitor
{
    /// <summary>
    /// A file change monitor for the database.
    /// </summary>
    class LibrarySyncRecordChangeMonitor : IDisposable, IServiceProvider, IDataChangeMonitor
    {
        #region Fields
        private bool disposed = false;
        /// <summary>
        /// Child container whose parent is the provider passed to the constructor; GetService
        /// lookups go through it and it is disposed with this monitor.
        /// </summary>
        private ServiceContainer services = null;

        /// <summary>
        /// Set once Dispose starts; after that StartMonitoring and StopMonitoring throw instead of
        /// touching the inner monitor.
        /// </summary>
        private bool disposing = false;

        /// <summary>
        /// Provide thread-safe when access public methods.
        /// </summary>
        private int methodAccessToken = ThreadSafeAccessor.IDEL;
        /// <summary>
        /// Provide thread-safe when the sync-records changed event is handled.
        /// </summary>
        private int dataAccessToken = ThreadSafeAccessor.IDEL;

        /// <summary>
        /// Keeps a second StartMonitoring call from creating another inner monitor, and makes
        /// StopMonitoring a no-op when nothing is running.
        /// </summary>
        private bool monitoringStarted = false;

        /// <summary>
        /// Inner file-change monitor; null whenever monitoring is stopped.
        /// </summary>
        private IDataChangeMonitor databaseMonitor = null;

        /// <summary>
        /// Stamp of the last event handled; an event carrying the same stamp is skipped without
        /// querying the database.
        /// </summary>
        private Guid lastDataStamp = Guid.Empty;
        /// <summary>
        /// Starts at DateTime.MinValue, so the first event always passes the staleness check.
        /// </summary>
        private DateTime lastStampTime;
        /// <summary>
        /// Sorted, distinct record ids from the last reported change; replaced only when a
        /// difference is found.
        /// </summary>
        private List<int> lastRecordIdList = new List<int>();
        /// <summary>
        /// Sorted chapter ids from the last reported change, replaced together with
        /// lastRecordIdList.
        /// </summary>
        private List<int> lastChapterIdList = new List<int>();
        #endregion



        #region Properties



        /// <summary>
        /// Gets or sets the check interval (in milliseconds).
        /// </summary>
        /// <value>The check interval.</value>
        public int DatabaseCheckInterval { get; set; }

        /// <summary>
        /// Gets or sets the CVDB file path.
        /// </summary>
        /// <value>The database file path.</value>
        public String DatabaseFilePath { get; set; }

        #endregion



        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="LibrarySyncRecordChangeMonitor"/> class.
        /// </summary>
        public LibrarySyncRecordChangeMonitor(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);

            disposing = false;

            methodAccessToken = ThreadSafeAccessor.IDEL;
            dataAccessToken = ThreadSafeAccessor.IDEL;
            monitoringStarted = false;

            databaseMonitor = null;

            lastDataStamp = Guid.Empty;
            lastRecordIdList = new List<int>();
            lastChapterIdList = new List<int>();
        }

        #endregion



        #region Functions

        #region IDisposable

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Runs from both Dispose and the finalizer, and the disposing argument is not consulted,
        /// so the inner monitor is stopped and the container disposed on either path. Each step
        /// swallows its own failure so the next one still runs and disposed is still set.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                // this. selects the field, because the parameter of the same name shadows it;
                // setting it first makes later Start/Stop calls throw.
                this.disposing = true;

                try
                {
                    StopMonitoringFileChange();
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

        #region IServiceProvider
        object IServiceProvider.GetService(Type serviceType)
        {
            return (services != null) ? services.GetService(serviceType) : null;
        }
        #endregion

        ~LibrarySyncRecordChangeMonitor()
        {
            Dispose(false);
        }

        #region IDataChangeMonitor Members

        #region DataChanged Event

        /// <summary>
        /// Backing delegate for the explicitly implemented DataChanged event; add and remove take
        /// methodAccessToken so they do not interleave with Start/Stop.
        /// </summary>
        private event EventHandler<DataChangedEventArgs> handler;
        event EventHandler<DataChangedEventArgs> IDataChangeMonitor.DataChanged
        {
            add
            {
                try
                {
                    ThreadSafeAccessor.AcquireAccess(ref methodAccessToken);

                    this.handler += value;
                }
                finally
                {
                    ThreadSafeAccessor.ReturnAccess(ref methodAccessToken);
                }
            }
            remove
            {
                try
                {
                    ThreadSafeAccessor.AcquireAccess(ref methodAccessToken);

                    this.handler -= value;
                }
                finally
                {
                    ThreadSafeAccessor.ReturnAccess(ref methodAccessToken);
                }
            }
        }

        /// <summary>
        /// Called only from databaseMonitor_DataChanged while dataAccessToken is held, so
        /// subscribers run inside that section.
        /// </summary>
        private void OnDataChanged(DataChangedEventArgs e)
        {
            if (handler != null)
            {
                handler(this, e);
            }
        }

        #endregion

        /// <summary>
        /// Does nothing when already started; the disposing check throws before any monitor is
        /// created, and the token is still returned in finally.
        /// </summary>
        void IDataChangeMonitor.StartMonitoring()
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref methodAccessToken);

                if (disposing)
                {
                    throw new Exception("monitor is being disposed.");
                }

                if (!monitoringStarted)
                {
                    StartMonitoringFileChange();

                    monitoringStarted = true;
                }
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref methodAccessToken);
            }
        }
        /// <summary>
        /// Mirror of StartMonitoring: throws while disposing and does nothing when not started.
        /// </summary>
        void IDataChangeMonitor.StopMonitoring()
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref methodAccessToken);

                if (disposing)
                {
                    throw new Exception("monitor is being disposed.");
                }

                if (monitoringStarted)
                {
                    StopMonitoringFileChange();

                    monitoringStarted = false;
                }
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref methodAccessToken);
            }
        }
        #endregion

        /// <summary>
        /// Reads DatabaseFilePath and DatabaseCheckInterval at this moment, so later changes to
        /// them apply only on the next start. The handler is attached before the inner monitor
        /// starts, so its first event is not missed.
        /// </summary>
        private void StartMonitoringFileChange()
        {
            String filePath = DatabaseFilePath;
            Int32 interval = DatabaseCheckInterval;
            const bool inSeperateThread = true;
            databaseMonitor = DataChangeMonitorFactory.CreateFileChangeMonitor(
                this,
                filePath,
                interval,
                inSeperateThread);
            databaseMonitor.DataChanged += new EventHandler<DataChangedEventArgs>(
                databaseMonitor_DataChanged);
            databaseMonitor.StartMonitoring();
        }
        /// <summary>
        /// Stops the inner monitor before detaching the handler, then disposes it if it is
        /// IDisposable. Removing via a new delegate works because delegate equality compares target
        /// and method.
        /// </summary>
        private void StopMonitoringFileChange()
        {
            if (databaseMonitor != null)
            {
                databaseMonitor.StopMonitoring();
                databaseMonitor.DataChanged -= new EventHandler<DataChangedEventArgs>(
                    databaseMonitor_DataChanged);
                if (databaseMonitor is IDisposable)
                {
                    ((IDisposable)databaseMonitor).Dispose();
                }
                databaseMonitor = null;
            }
        }

        /// <summary>
        /// Returns a map from chapter id to record id for every video chapter of a record with
        /// ObjectTypeID 1, an existing category row, and the sync-completed HomeStatus bit set.
        /// </summary>
        private Dictionary<int, int> GetSyncRecordChapterList()
        {
            Dictionary<int, int> recordChapterIdList = new Dictionary<int, int>();

            // Divisor that picks the HomeStatus bit under test; dividing by 1 tests the lowest
            // bit.
            const int DEFAULT_VIDEO_HOME_STATE = 1;
            const int SYNCHRONIZE_COMPLETED_STATE = 1;
            // Integer division then MOD 2 extracts one bit. Example: HomeStatus 5 gives (5 \ 1)
            // MOD 2 = 1, so it is selected; HomeStatus 4 gives 0, so it is skipped.
            string sqlString = string.Format(
@"SELECT c.ID AS ChapterId, b.ID AS RecordId FROM CV_Categories a, CV_Videos b, CV_VideoChapters c WHERE a.ID=b.CategoryID AND b.ObjectTypeID=1 AND b.ID=c.VideoID AND (b.HomeStatus \ {0}) MOD 2 = {1} ORDER BY b.ID, c.ID;",
                DEFAULT_VIDEO_HOME_STATE,
                SYNCHRONIZE_COMPLETED_STATE);

            string filePath = DatabaseFilePath;
            // A separate read-only Database per call; the using block disposes it after the
            // connection is closed in finally.
            using (Database database = new Database
            {
                IsReadOnly = true,
                DataSource = filePath
            })
            {
                try
                {
                    OleDbConnection conn = database.DataConnection;

                    conn.Open();
                    using (IDbCommand dbCmd = new OleDbCommand(sqlString, conn))
                    {
                        using (IDataReader dbReader = dbCmd.ExecuteReader())
                        {
                            while (dbReader.Read())
                            {
                                int chapterId = dbReader.GetValue<Int32>(0);
                                int recordId = dbReader.GetValue<Int32>(1);

                                // Add throws if a chapter id appears twice, which aborts the whole
                                // query.
                                recordChapterIdList.Add(chapterId, recordId);
                            }
                        }
                    }
                }
                finally
                {
                    try
                    {
                        // Close failures are swallowed so they cannot replace an exception thrown
                        // by the query.
                        database.DataConnection.Close();
                    }
                    catch { }
                }
            }

            return recordChapterIdList;
        }

        void databaseMonitor_DataChanged(object sender, DataChangedEventArgs e)
        {
            Int32 timeout = DatabaseCheckInterval;
            // Waits at most one check interval for a previous event to finish; if the token is not
            // obtained, this event is dropped and its stamp is not recorded.
            if (!ThreadSafeAccessor.AcquireAccess(ref dataAccessToken, timeout))
            {
                return;
            }

            try
            {
                DateTime stampTime = e.StampTime;
                // Events older than the last handled one are ignored; an equal time passes.
                if (lastStampTime > stampTime)
                {
                    return;
                }

                Guid dataStamp = e.DataStamp;
                if (lastDataStamp == dataStamp)
                {
                    return;
                }

                Boolean notifyListener = false;

                // Retrieve sync-complete record list.
                Dictionary<int, int> recordChapterIdList = null;
                ActionExtension.TryToDo(() =>
                {
                    recordChapterIdList = GetSyncRecordChapterList();
                });

                // Compare if record list changed
                List<int> recordIdList = recordChapterIdList.Values.Distinct().OrderBy(r => r).ToList();
                List<int> chapterIdList = recordChapterIdList.Keys.OrderBy(c => c).ToList();
                if (!notifyListener)
                {
                    // lastRecordIdList has the id, that the recordIdList does not have.
                    if (lastRecordIdList.Except(recordIdList).FirstOrDefault() > 0)
                    {
                        notifyListener = true;
                    }
                }
                if (!notifyListener)
                {
                    // recordIdList has the id, that the lastRecordIdList does not have.
                    if (recordIdList.Except(lastRecordIdList).FirstOrDefault() > 0)
                    {
                        notifyListener = true;
                    }
                }
                // Compare if chapter list changed
                if (!notifyListener)
                {
                    // lastChapterIdList has the id, that the ChapterIdList does not have.
                    if (lastChapterIdList.Except(chapterIdList).FirstOrDefault() > 0)
                    {
                        notifyListener = true;
                    }
                }
                if (!notifyListener)
                {
                    // chapterIdList has the id, that the lastChapterIdList does not have.
                    if (chapterIdList.Except(lastChapterIdList).FirstOrDefault() > 0)
                    {
                        notifyListener = true;
                    }
                }
                // The stored lists change only when something is reported, so later events compare
                // against the last reported state.
                if (notifyListener)
                {
                    lastRecordIdList = recordIdList;
                    lastChapterIdList = chapterIdList;
                    OnDataChanged(new DataChangedEventArgs
                    {
                        DataStamp = dataStamp,
                        StampTime = stampTime
                    });
                }

                // The stamp is recorded even when nothing changed, so a repeat of it skips the
                // query; after an exception these lines are skipped and the stamp is not recorded.
                lastDataStamp = dataStamp;
                lastStampTime = stampTime;
            }
            catch (Exception exp)
            {
                // Errors are written to the console and not rethrown to the inner monitor.
                Console.WriteLine(exp.ToString());
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }

        #endregion
    }
}
