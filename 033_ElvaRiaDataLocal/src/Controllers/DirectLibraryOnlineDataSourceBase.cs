/*
 * Holds a typed ElvaRiaVideo dataset as a cache of the library database and exposes it through
 * RawData. The public Load methods open a read-only Database on DatabaseFilePath and run pairs of
 * protected helpers: a Remove step that drops the cached rows in scope and commits with
 * AcceptChanges, then a Load step that fills the same table. Most Load steps join through
 * CV_Categories and CV_Videos, so rows whose record or category is missing are left out.
 * Record-info loading first resolves the binary and cache directories from CvNetEx when they are
 * unset. Path properties raise PropertyChanged, and the category helpers fill NULL HomeStatus
 * values in the database and in the cache.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using ElvaRiaPackageUtil;

namespace ElvaRia.Data.Local.Controllers
{
    /// <summary>
    /// Keeps one ElvaRiaVideo dataset and refills its tables from the database file on demand.
    /// Each load opens its own read-only Database, removes the rows it is about to reload, then
    /// fills them, so a repeated load replaces rows instead of adding to them.
    /// </summary>
    public class DirectLibraryOnlineDataSourceBase : IDisposable, IServiceProvider, INotifyPropertyChanged,
                                                     ILibraryDataSource, ICvdbReader
    {
        #region Properties

        #region Interfaces

        /// <summary>
        /// Set once Dispose has run; later Dispose calls return at once.
        /// </summary>
        protected bool Disposed;
        /// <summary>
        /// Child container over the constructor's provider, answering GetService and disposed on
        /// both dispose paths.
        /// </summary>
        private ServiceContainer services;

        #endregion

        protected const int DEFAULT_HOME_STATUS = 1;
        protected const int ROOT_CATEGORY_ID = 0;

        #region databaseFilePath

        protected string databaseFilePath;

        /// <summary>
        /// Raises PropertyChanged only when the value differs; the path is read again by each Load
        /// call, so a new value applies to the next load.
        /// </summary>
        public string DatabaseFilePath
        {
            get { return databaseFilePath; }
            set
            {
                if (databaseFilePath != value)
                {
                    databaseFilePath = value;
                    OnPropertyChanged("DatabaseFilePath");
                }
            }
        }

        #endregion

        #region binaryDirPath

        protected string binaryDirPath;

        /// <summary>
        /// Left null or empty, it is replaced with the server data path by InitializePaths on the
        /// next LoadRecordInfo.
        /// </summary>
        public string BinaryDirPath
        {
            get { return binaryDirPath; }
            set
            {
                if (binaryDirPath != value)
                {
                    binaryDirPath = value;
                    OnPropertyChanged("BinaryDirPath");
                }
            }
        }

        #endregion

        #region localCacheDirPath

        protected string localCacheDirPath;

        /// <summary>
        /// A non-empty value is stored with exactly one trailing separator: "cache", and "cache"
        /// followed by several separators, both become "cache" plus one separator. Null or empty is
        /// kept as given and later replaced by InitializePaths.
        /// </summary>
        public string LocalCacheDirPath
        {
            get { return localCacheDirPath; }
            set
            {
                if (localCacheDirPath != value)
                {
                    localCacheDirPath = value;
                    if (!String.IsNullOrEmpty(localCacheDirPath))
                    {
                        localCacheDirPath = localCacheDirPath.TrimEnd(Path.DirectorySeparatorChar) +
                                            Path.DirectorySeparatorChar;
                    }
                    OnPropertyChanged("LocalCacheDirPath");
                }
            }
        }

        #endregion

        protected ElvaRiaVideo dsLib;
        /// <summary>
        /// Returns the live dataset held in the field, so its contents change whenever a Load or
        /// Remove method runs.
        /// </summary>
        public ElvaRiaVideo RawData
        {
            get { return dsLib; }
        }

        #endregion

        #region Constructors

        public DirectLibraryOnlineDataSourceBase(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            // With EnforceConstraints off, tables can be filled piecemeal, such as the chapters of
            // one record, without constraint checks.
            dsLib = new ElvaRiaVideo { EnforceConstraints = false };
        }

        #endregion

        #region Functions

        /// <summary>
        /// A new category may hold a NULL HomeStatus, which the flag arithmetic leaves NULL; it is
        /// given a value before its flag is set.
        /// </summary>
        protected static void FillNullCategoryHomeStatus(OleDbConnection conn, int categoryId)
        {
            // OleDb binds the ? placeholder by position, so the parameter name is only a label;
            // the WHERE clause touches a row only while HomeStatus is still NULL, so an existing
            // value is never overwritten.
            var trans = new ElvaRia.Data.Local.Models.OleDbTransactionParameter();
            trans.Items.Add(new ElvaRia.Data.Local.Models.OleDbTransactionParameter.OleDbTransactionParameterItem() { SqlStatement = "UPDATE CV_Categories SET HomeStatus=1 WHERE ID=? AND HomeStatus IS NULL;" });
            trans.Items[0].Parameters.Add(new OleDbParameter("@id", categoryId));
            conn.ExecuteNonQuery(trans);
        }

        /// <summary>
        /// The cache twin of FillNullCategoryHomeStatus.
        /// </summary>
        protected void FillNullCategoryHomeStatusInCache(int categoryId)
        {
            // Uses IsNull because the typed HomeStatus property throws on a DBNull value; only an
            // existing row whose value is NULL gets 0.
            var newRow = dsLib.CV_Categories.FirstOrDefault(c => c.ID == categoryId);
            if (newRow != null && newRow.IsNull("HomeStatus"))
                newRow.HomeStatus = 0;
        }

        /// <summary>
        /// Returns the category and its descendants depth-first, parent before children. Each ID
        /// appears once, so parent loops in the cache do not repeat.
        /// </summary>
        protected System.Collections.Generic.List<int> GetCategoryCascadeIdList(int categoryId)
        {
            // Example: if category 1 has children 2 and 3 in table order and 2 has child 4, the
            // result is [1, 2, 4, 3]. Children are pushed in reverse so the first child is popped
            // first, and the start id is included even when no row has it.
            var idList = new System.Collections.Generic.List<int>();
            var stack = new System.Collections.Generic.Stack<int>();
            stack.Push(categoryId);
            while (stack.Count > 0)
            {
                int id = stack.Pop();
                if (idList.Contains(id))
                    continue;
                idList.Add(id);
                foreach (int childId in dsLib.CV_Categories.Where(c => c.ParentID == id).Select(c => c.ID).Reverse())
                    stack.Push(childId);
            }
            return idList;
        }

        #region ILibraryDataSource Members

        /// <summary>
        /// Does nothing in this class; cache content is loaded only through the public Load
        /// methods.
        /// </summary>
        void ILibraryDataSource.LoadLibraryContent()
        {
        }
        #endregion

        #region ICvdbReader Members

        /// <summary>
        /// Paths are resolved first because the dataset's LoadRecordInfo receives them as
        /// arguments.
        /// </summary>
        void ICvdbReader.LoadRecordInfo(int id, ClkPackage clkPkg)
        {
            InitializePaths();
            dsLib.LoadRecordInfo(binaryDirPath, localCacheDirPath, id, clkPkg);
        }
        #endregion


        /// <summary>
        /// Fills only empty paths, so values set through the properties win; the cache directory
        /// falls back to the server cache path, then to the binary path. Fields are written
        /// directly, so no PropertyChanged is raised and the trailing-separator rule of
        /// LocalCacheDirPath is not applied.
        /// </summary>
        private void InitializePaths()
        {
            using (CvNetEx CvNetEx = new CvNetEx())
            {
                if (String.IsNullOrEmpty(this.binaryDirPath))
                {
                    this.binaryDirPath = CvNetEx.GetLibraryServerDataPath();
                }
                if (String.IsNullOrEmpty(this.localCacheDirPath))
                {
                    this.localCacheDirPath = CvNetEx.GetLibraryServerLocalCachePath();
                    if (String.IsNullOrEmpty(this.localCacheDirPath))
                    {
                        this.localCacheDirPath = this.binaryDirPath;
                    }
                }
            }
        }

        #region IDisposable

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// disposing is false when called from the finalizer, which leaves dsLib alone; the service
        /// container is disposed on both paths.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (Disposed)
            {
                return;
            }
            if (disposing)
            {
                if (dsLib != null)
                {
                    dsLib.Dispose();
                }
            }
            services.Dispose();

            Disposed = true;
        }
        #endregion

        #region IServiceProvider

        object IServiceProvider.GetService(Type serviceType)
        {
            return (services != null) ? 
                services.GetService(serviceType) : null;
        }
        #endregion

        ~DirectLibraryOnlineDataSourceBase()
        {
            Dispose(false);
        }

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        #endregion

        /// <summary>
        /// AcceptChanges runs on the whole dataset, so pending edits in other tables are accepted
        /// as well.
        /// </summary>
        protected void RemoveCategoryTable()
        {
            dsLib.CV_Categories.Clear();
            dsLib.AcceptChanges();
        }
        /// <summary>
        /// Loads every category row, with no filter.
        /// </summary>
        protected void LoadCategoryTable(OleDbConnection conn)
        {
            string sqlString = "SELECT * FROM CV_Categories;";
            conn.Fill(dsLib, dsLib.CV_Categories.TableName, sqlString);
        }

        /// <summary>
        /// Replaces all categories and all records of object types 1 and 3; chapters, resources,
        /// series and tags already in the cache are left as they were.
        /// </summary>
        public void LoadRecordBriefContent()
        {
            using (Database database = new Database
            {
                IsReadOnly = true,
                DataSource = this.DatabaseFilePath
            })
            {
                OleDbConnection conn = database.DataConnection;

                RemoveCategoryTable();
                LoadCategoryTable(conn);

                RemoveRecordTable();
                LoadRecordTableItems(conn);
            }
        }
        /// <summary>
        /// Refreshes one record. Categories, series and tags are replaced whole, while the record
        /// row, its audio and video chapters, resources and tag maps are replaced only for this id.
        /// A record no longer in the database ends up removed from the cache, since its Remove step
        /// runs and its Load step finds nothing.
        /// </summary>
        public void LoadRecordContent(int id)
        {
            using (Database database = new Database
            {
                IsReadOnly = true,
                DataSource = this.DatabaseFilePath
            })
            {
                OleDbConnection conn = database.DataConnection;

                RemoveCategoryTable();
                LoadCategoryTable(conn);

                RemoveRecordTableItemFromCache(id);
                LoadRecordTableItem(conn, id);

                RemoveAudioChapterTableItems(id);
                LoadAudioChapterTableItems(conn, id);

                RemoveVideoChapterTableItems(id);
                LoadVideoChapterTableItems(conn, id);

                RemoveResourceTable(id);
                LoadResourceTable(conn, id);

                RemoveSeriesTableItemsFromCache();
                LoadSeriesTableItems(conn);

                RemoveTagTable();
                LoadTagTable(conn);

                RemoveTagMapTable(id);
                LoadTagMapTable(conn, id);
            }
        }

        protected void RemoveRecordTable()
        {
            dsLib.CV_Videos.Clear();
            dsLib.AcceptChanges();
        }
        /// <summary>
        /// Only the first row with this id is deleted; Delete followed by AcceptChanges takes it
        /// out of the table.
        /// </summary>
        protected void RemoveRecordTableItemFromCache(int id)
        {
            var currentItem = dsLib.CV_Videos.FirstOrDefault(r => r.ID == id);
            if (currentItem != null)
            {
                currentItem.Delete();
            }
            dsLib.AcceptChanges();
        }
        protected void LoadRecordTableItems(OleDbConnection conn)
        {
            // The inner join drops records whose category row is missing; ObjectTypeID is limited
            // to 1 and 3.
            string sqlString = @"SELECT b.* FROM CV_Categories a, CV_Videos b WHERE a.ID=b.CategoryID AND ObjectTypeID IN(1, 3);";
            conn.Fill(dsLib, dsLib.CV_Videos.TableName, sqlString);
        }
        protected void LoadRecordTableItem(OleDbConnection conn, int id)
        {
            // Loads the record whatever its ObjectTypeID, unlike the brief load; the id is
            // formatted into the SQL text as an integer.
            string sqlString = String.Format(@"SELECT b.* FROM CV_Categories a, CV_Videos b WHERE a.ID=b.CategoryID AND b.ID={0};", id);
            conn.Fill(dsLib, dsLib.CV_Videos.TableName, sqlString);
        }
        /// <summary>
        /// homeStatus is the divisor choosing the HomeStatus bit, and withStatus chooses whether
        /// that bit must be set or clear. Example with homeStatus 2: HomeStatus 6 gives 6 \ 2 = 3
        /// and 3 MOD 2 = 1, so it matches when withStatus is true. No Remove step runs here.
        /// </summary>
        protected void LoadRecordTableItems(OleDbConnection conn,
            int homeStatus, bool withStatus)
        {
            string sqlString = null;
            if (withStatus)
            {
                sqlString = String.Format(@"SELECT b.* FROM CV_Categories a, CV_Videos b WHERE a.ID=b.CategoryID AND b.ObjectTypeID IN(1, 3) AND (b.HomeStatus\{0}) MOD 2=1;", homeStatus);
            }
            else
            {
                sqlString = String.Format(@"SELECT b.* FROM CV_Categories a, CV_Videos b WHERE a.ID=b.CategoryID AND b.ObjectTypeID IN(1, 3) AND (b.HomeStatus\{0}) MOD 2=0;", homeStatus);
            }
            conn.Fill(dsLib, dsLib.CV_Videos.TableName, sqlString);
        }

        public void LoadVideoChapters(int recordId)
        {
            using (Database database = new Database
            {
                IsReadOnly = true,
                DataSource = DatabaseFilePath
            })
            {
                OleDbConnection conn = database.DataConnection;

                RemoveVideoChapterTableItems(recordId);
                LoadVideoChapterTableItems(conn, recordId);
            }
        }

        /// <summary>
        /// Delete marks each chapter of the record; AcceptChanges then removes the marked rows from
        /// the table.
        /// </summary>
        protected void RemoveVideoChapterTableItems(int recordId)
        {
            var matches = dsLib.CV_VideoChapters.Where(c => c.VideoID == recordId);
            foreach (var match in matches)
            {
                match.Delete();
            }
            dsLib.AcceptChanges();
        }

        /// <summary>
        /// Chapters are loaded only when their record and that record's category exist.
        /// </summary>
        protected void LoadVideoChapterTableItems(OleDbConnection conn,
            int recordId)
        {
            string sqlString = String.Format(
                @"SELECT c.* FROM CV_Categories a, CV_Videos b, CV_VideoChapters c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND c.VideoID={0};",
                recordId);
            conn.Fill(
                dsLib, dsLib.CV_VideoChapters.TableName, sqlString);
        }

        public void LoadAudioChapters(int recordId)
        {
            using (Database database = new Database
            {
                IsReadOnly = true,
                DataSource = this.DatabaseFilePath
            })
            {
                OleDbConnection conn = database.DataConnection;

                RemoveAudioChapterTableItems(recordId);
                LoadAudioChapterTableItems(conn, recordId);
            }
        }

        protected void RemoveAudioChapterTable()
        {
            dsLib.CV_AudioChapters.Clear();
            dsLib.AcceptChanges();
        }
        /// <summary>
        /// Removes the cached audio chapters whose AudioID is this record id.
        /// </summary>
        private void RemoveAudioChapterTableItems(int recordId)
        {
            var matches = dsLib.CV_AudioChapters.Where(c => c.AudioID == recordId);
            foreach (var match in matches)
            {
                match.Delete();
            }
            dsLib.AcceptChanges();
        }

        /// <summary>
        /// Loads audio chapters for all records, joining to CV_Videos through AudioID.
        /// </summary>
        protected void LoadAudioChapterTable(OleDbConnection conn)
        {
            string sqlString = @"SELECT c.* FROM CV_Categories a, CV_Videos b, CV_AudioChapters c WHERE a.ID=b.CategoryID AND b.ID=c.AudioID;";
            conn.Fill(dsLib, dsLib.CV_AudioChapters.TableName, sqlString);
        }

        /// <summary>
        /// Same HomeStatus bit test as the record overload, applied to the record that owns each
        /// audio chapter.
        /// </summary>
        protected void LoadAudioChapterTable(OleDbConnection conn,
            int homeStatus, bool withStatus)
        {
            string sqlString = null;
            if (withStatus)
            {
                sqlString = String.Format(
                    @"SELECT c.* FROM CV_Categories a, CV_Videos b, CV_AudioChapters c WHERE a.ID=b.CategoryID AND b.ID=c.AudioID AND (b.HomeStatus\{0}) MOD 2=1;",
                    homeStatus);
            }
            else
            {
                sqlString = String.Format(
                    @"SELECT c.* FROM CV_Categories a, CV_Videos b, CV_AudioChapters c WHERE a.ID=b.CategoryID AND b.ID=c.AudioID AND (b.HomeStatus\{0}) MOD 2=0;",
                    homeStatus);
            }
            conn.Fill(dsLib, dsLib.CV_AudioChapters.TableName, sqlString);
        }

        private void LoadAudioChapterTableItems(OleDbConnection conn,
            int recordId)
        {
            string sqlString = String.Format(
                @"SELECT c.* FROM CV_Categories a, CV_Videos b, CV_AudioChapters c WHERE a.ID=b.CategoryID AND b.ID=c.AudioID AND c.AudioID={0};",
                recordId);
            conn.Fill(dsLib, dsLib.CV_AudioChapters.TableName, sqlString);
        }

        /// <summary>
        /// Unlike the other public Load methods, no Remove step runs before this fill.
        /// </summary>
        public void LoadResourceItem(int resourceId)
        {
            using (Database database = new Database
            {
                IsReadOnly = true,
                DataSource = this.DatabaseFilePath
            })
            {
                OleDbConnection conn = database.DataConnection;
                LoadResourceTableItem(conn, resourceId);
            }
        }
        protected void RemoveResourceTable()
        {
            dsLib.CV_Resources.Clear();
            dsLib.AcceptChanges();
        }

        /// <summary>
        /// Loads resources of every record with object type 1 or 3.
        /// </summary>
        protected void LoadResourceTable(OleDbConnection conn)
        {
            string sqlString = @"SELECT c.* FROM CV_Categories a, CV_Videos b, CV_Resources c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND b.ObjectTypeID IN(1, 3);";
            conn.Fill(dsLib, dsLib.CV_Resources.TableName, sqlString);
        }
        protected void LoadResourceTable(OleDbConnection conn,
            int homeStatus, bool withStatus)
        {
            string sqlString = null;
            if (withStatus)
            {
                sqlString = String.Format(
                    @"SELECT c.* FROM CV_Categories a, CV_Videos b, CV_Resources c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND b.ObjectTypeID IN(1, 3) AND (b.HomeStatus\{0}) MOD 2=1;",
                    homeStatus);
            }
            else
            {
                sqlString = String.Format(
                    @"SELECT c.* FROM CV_Categories a, CV_Videos b, CV_Resources c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND b.ObjectTypeID IN(1, 3) AND (b.HomeStatus\{0}) MOD 2=0;",
                    homeStatus);
            }
            conn.Fill(dsLib, dsLib.CV_Resources.TableName, sqlString);
        }

        /// <summary>
        /// Removes every cached resource whose VideoID is this record id.
        /// </summary>
        protected void RemoveResourceTable(int recordId)
        {
            var matches = dsLib.CV_Resources.Where(r => r.VideoID == recordId);
            foreach (var match in matches)
            {
                match.Delete();
            }
            dsLib.AcceptChanges();
        }
        protected void LoadResourceTable(OleDbConnection conn,
            int recordId)
        {
            string sqlString = String.Format(
                @"SELECT c.* FROM CV_Categories a, CV_Videos b, CV_Resources c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND c.VideoID={0};",
                recordId);
            conn.Fill(dsLib, dsLib.CV_Resources.TableName, sqlString);
        }
        /// <summary>
        /// Looks up one resource by its own ID rather than by record.
        /// </summary>
        protected void LoadResourceTableItem(OleDbConnection conn,
            int resourceId)
        {
            string sqlString = String.Format(
                @"SELECT c.* FROM CV_Categories a, CV_Videos b, CV_Resources c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND c.ID={0};",
                resourceId);
            conn.Fill(dsLib, dsLib.CV_Resources.TableName, sqlString);
        }

        protected void RemoveSeriesTableItemsFromCache()
        {
            dsLib.CV_Series.Clear();
            dsLib.AcceptChanges();
        }
        /// <summary>
        /// Series rows load without any join, so all of them are cached.
        /// </summary>
        protected void LoadSeriesTableItems(OleDbConnection conn)
        {
            string sqlString = "SELECT * FROM CV_Series;";
            conn.Fill(dsLib, dsLib.CV_Series.TableName, sqlString);
        }

        protected void RemoveTagTable()
        {
            dsLib.CV_Tags.Clear();
            dsLib.AcceptChanges();
        }

        /// <summary>
        /// Only this record's tag maps are removed; tag rows themselves are cleared by
        /// RemoveTagTable.
        /// </summary>
        protected void RemoveTagMapTable(int recordId)
        {
            var matches = dsLib.CV_TagMaps.Where(m => m.VideoID == recordId);
            foreach (var match in matches)
            {
                match.Delete();
            }
            dsLib.AcceptChanges();
        }
        protected void LoadTagTable(OleDbConnection conn)
        {
            string sqlString = "SELECT * FROM CV_Tags;";
            conn.Fill(dsLib, dsLib.CV_Tags.TableName, sqlString);
        }
        /// <summary>
        /// The join with CV_Tags leaves out maps whose tag row is missing.
        /// </summary>
        protected void LoadTagMapTable(OleDbConnection conn,
            int recordId)
        {
            string sqlString = String.Format(
                @"SELECT c.* FROM CV_Categories a, CV_Videos b, CV_TagMaps c, CV_Tags d WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND c.TagID=d.ID AND c.VideoID={0};",
                recordId);
            conn.Fill(dsLib, dsLib.CV_TagMaps.TableName, sqlString);
        }

        #endregion
    }
}
