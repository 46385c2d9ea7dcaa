/*
 * Keeps one loaded library data source and replaces it when the database file's last write time
 * changes. A caller either loads synchronously or queues a background load on the thread pool.
 * Both paths must win dataLoadToken before LoadLibraryData builds a fresh TDATASOURCE, raises
 * DataSourceChanging, swaps it in and raises DataSourceChanged. Each request carries an increasing
 * LoadState Id, which lets background requests give way to newer ones, while the number of
 * synchronous callers is capped.
 */
namespace ElvaRia.Data.Local
{
    using System;
    using System.IO;
    using System.Threading;

    public class LibraryDataProvider<TDATASOURCE>
        where TDATASOURCE : ILibraryDataSource, new()
    {
        #region Constants
        private const int DEFAULT_LOAD_TIMEOUT = 5000;
        private const int MAX_QUEUE_ITEM_COUNT = 32;
        #endregion

        #region Fields
        /// <summary>
        /// Ticks of the database file's last write time, read just before the current data source
        /// was loaded; a request whose file still shows these ticks skips loading.
        /// </summary>
        private long lastWriteTime;
        private TDATASOURCE datasource;
        /// <summary>
        /// Id of the newest background request that failed to get the load token and is retrying;
        /// older waiters see it and give up.
        /// </summary>
        private long lastQueueId;
        private int dataQueueToken;
        private int queueCount;
        /// <summary>
        /// Id of the last request whose load finished without an exception; background requests at
        /// or below it are dropped.
        /// </summary>
        private long lastDataLoadId;
        /// <summary>
        /// Held for the whole of one load, so only one LoadLibraryData body runs at a time.
        /// </summary>
        private int dataLoadToken;
        #endregion

        #region Events
        public event EventHandler<DataSourceChangingEventArgs> DataSourceChanging;
        public event EventHandler<DataSourceChangedEventArgs> DataSourceChanged;
        #endregion

        #region Properties
        public int LoadTimeout
        {
            get;
            set;
        }
        public string DatabaseFilePath
        {
            get;
            set;
        }
        public string BinaryDirPath
        {
            get;
            set;
        }
        public long LastWriteTime
        {
            get
            {
                return this.lastWriteTime;
            }
        }
        #endregion

        #region Constructors
        public LibraryDataProvider()
        {
            this.LoadTimeout = DEFAULT_LOAD_TIMEOUT;
            this.DatabaseFilePath = LibraryInfo.DatabaseFilePath;
            this.BinaryDirPath = LibraryInfo.BinaryDirPath;
            this.dataQueueToken = 0;
            this.dataLoadToken = 0;
        }
        #endregion

        #region Methods
        public TDATASOURCE GetLibraryDataSource()
        {
            return this.GetLibraryDataSource(false);
        }
        public TDATASOURCE GetLibraryDataSource(bool getLatestVersion)
        {
            string binaryDirPath = this.BinaryDirPath;
            string databaseFilePath = this.DatabaseFilePath;
            // With getLatestVersion the load runs on the calling thread before returning.
            // Otherwise the current source is returned at once, which is the default value until a
            // first load completes, and the refreshed source arrives later through
            // DataSourceChanged.
            if (getLatestVersion)
            {
                this.LoadLibraryData(new LoadState { BinaryDirPath = binaryDirPath, DatabaseFilePath = databaseFilePath, WaitForResult = true });
            }
            else
            {
                ThreadPool.QueueUserWorkItem(this.LoadLibraryData, new LoadState { BinaryDirPath = binaryDirPath, DatabaseFilePath = databaseFilePath, WaitForResult = false });
            }
            return this.datasource;
        }

        private bool AcquireAccessInQueue(LoadState loadState)
        {
            bool success = false;
            int timeout = this.LoadTimeout;
            while (!success)
            {
                success = ThreadSafeAccessor.AcquireAccess(ref this.dataLoadToken, timeout);
                // A load with this Id or a later one has already finished, so this request is
                // stale.
                if (loadState.Id <= this.lastDataLoadId)
                {
                    if (success)
                    {
                        ThreadSafeAccessor.ReturnAccess(ref this.dataLoadToken);
                    }
                    return false;
                }

                if (!success)
                {
                    // The acquire failed, and only the newest waiting request keeps retrying.
                    // Example: while a load runs, requests 5 and 6 both fail; 5 records
                    // lastQueueId 5, then 6 records 6, and on its next failure 5 sees 6 >= 5 and
                    // quits.
                    if (this.lastQueueId >= loadState.Id)
                    {
                        return false;
                    }
                    ThreadSafeAccessor.AcquireAccess(ref this.dataQueueToken);
                    try
                    {
                        // Checked again under dataQueueToken because another request may have
                        // recorded a newer Id between the first check and taking the token.
                        if (this.lastQueueId >= loadState.Id)
                        {
                            return false;
                        }
                        this.lastQueueId = loadState.Id;
                    }
                    finally
                    {
                        ThreadSafeAccessor.ReturnAccess(ref this.dataQueueToken);
                    }
                }
                else
                {
                    FileInfo databaseFileInfo = new FileInfo(loadState.DatabaseFilePath);
                    // The token is held but the file is unchanged since the last load, so there is
                    // nothing to do.
                    if (databaseFileInfo.LastWriteTime.Ticks == this.lastWriteTime)
                    {
                        if (success)
                        {
                            ThreadSafeAccessor.ReturnAccess(ref this.dataLoadToken);
                        }
                        return false;
                    }
                }
            }

            // Returns true while still holding dataLoadToken; LoadLibraryData releases it.
            return true;
        }
        private bool AcquireAccess(LoadState loadState)
        {
            // At most 32 synchronous callers may wait here; the 33rd and later get false at once
            // without loading.
            if (Interlocked.Increment(ref this.queueCount) > MAX_QUEUE_ITEM_COUNT)
            {
                Interlocked.Decrement(ref this.queueCount);
                return false;
            }

            bool success = false;
            int timeout = this.LoadTimeout;

            while (!success)
            {
                success = ThreadSafeAccessor.AcquireAccess(ref this.dataLoadToken, timeout);
                // Checked on every pass, so a waiting caller stops as soon as another load has
                // picked up the file's current write time.
                FileInfo databaseFileInfo = new FileInfo(loadState.DatabaseFilePath);
                if (databaseFileInfo.LastWriteTime.Ticks == this.lastWriteTime)
                {
                    if (success)
                    {
                        ThreadSafeAccessor.ReturnAccess(ref this.dataLoadToken);
                    }
                    Interlocked.Decrement(ref this.queueCount);
                    return false;
                }
            }

            Interlocked.Decrement(ref this.queueCount);
            return true;
        }
        private void LoadLibraryData(object state)
        {
            LoadState loadState = state as LoadState;

            bool success = false;
            if (loadState.WaitForResult)
            {
                success = this.AcquireAccess(loadState);
            }
            else
            {
                success = this.AcquireAccessInQueue(loadState);
            }

            if (!success)
            {
                return;
            }
            try
            {
                string binaryDirPath = loadState.BinaryDirPath;
                string databaseFileName = loadState.DatabaseFilePath;
                FileInfo databaseFileInfo = new FileInfo(databaseFileName);
                // The write time is read before loading, so a change made during the load leaves
                // lastWriteTime older than the file, and the next request reloads.
                long loadedWriteTime = databaseFileInfo.LastWriteTime.Ticks;
                TDATASOURCE newDataSource = new TDATASOURCE() { DatabaseFilePath = databaseFileName, BinaryDirPath = binaryDirPath };
                newDataSource.LoadLibraryContent();
                // Handlers see the old and new sources before the swap; an exception thrown here
                // leaves the current source in place.
                this.OnDataSourceChanging(new DataSourceChangingEventArgs() { OldDataSource = this.datasource, NewDataSource = newDataSource });
                TDATASOURCE oldDataSource = this.datasource;
                this.datasource = newDataSource;
                this.lastWriteTime = loadedWriteTime;
                this.OnDataSourceChanged(new DataSourceChangedEventArgs() { OldDataSource = oldDataSource, NewDataSource = newDataSource });
                // Set only after a load and both events complete; after an exception it stays
                // unchanged, so queued background requests are not dropped as stale.
                this.lastDataLoadId = loadState.Id;
            }
            catch (Exception ex)
            {
                // Errors are written to the console and swallowed, so callers keep getting the
                // previous data source.
                Console.WriteLine(ex.ToString());
            }
            finally
            {
                // Released on every path, including failures, because both acquire methods return
                // true only while they hold it.
                ThreadSafeAccessor.ReturnAccess(ref this.dataLoadToken);
            }
        }
        #endregion

        #region Event method
        protected virtual void OnDataSourceChanging(DataSourceChangingEventArgs e)
        {
            if (this.DataSourceChanging != null)
            {
                this.DataSourceChanging(this, e);
            }
        }
        protected virtual void OnDataSourceChanged(DataSourceChangedEventArgs e)
        {
            if (this.DataSourceChanged != null)
            {
                this.DataSourceChanged(this, e);
            }
        }
        #endregion


        private class LoadState
        {
            /// <summary>
            /// Shared by every LoadState of the same TDATASOURCE, so Ids increase across all
            /// providers of that type.
            /// </summary>
            private static long lastId;
            private long id;

            public long Id
            {
                get
                {
                    return this.id;
                }
            }

            public bool WaitForResult
            {
                get;
                set;
            }
            public string BinaryDirPath
            {
                get;
                set;
            }
            public string DatabaseFilePath
            {
                get;
                set;
            }

            #region Constructors
            public LoadState()
            {
                this.id = Interlocked.Increment(ref LoadState.lastId);
            }
            #endregion
        }

        public class DataSourceChangedEventArgs : EventArgs
        {
            public TDATASOURCE OldDataSource
            {
                get;
                set;
            }
            public TDATASOURCE NewDataSource
            {
                get;
                set;
            }
        }

        public class DataSourceChangingEventArgs : EventArgs
        {
            public TDATASOURCE OldDataSource
            {
                get;
                set;
            }
            public TDATASOURCE NewDataSource
            {
                get;
                set;
            }
        }
    }
}
