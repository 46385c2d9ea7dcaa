using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Data.Local
{
    #region Declarations

    /// <summary>
    /// Provides the ElvaRia local file data connectivity.
    /// </summary>
    public partial class DirectLibraryDataSource : IDisposable, IServiceProvider, INotifyPropertyChanged, ILibraryDataSource, ICvdbReader
    {
        /// <summary>
        /// Library root category ID
        /// </summary>
        private const int ROOT_CATEGORY_ID = 0;

        /// <summary>
        /// Maximum delete count per SQL query.
        /// </summary>
        private const int MAX_DELETE_COUNT = 100;

        #region Variables

        private bool disposed;

        private ServiceContainer services;

        /// <summary>
        /// Each public operation opens its own Database on this path. Loads open it read-only, and
        /// edits open it writable.
        /// </summary>
        private string databaseFilePath;

        /// <summary>
        /// CV data server binary data path.
        /// </summary>
        private string binaryDirPath;

        /// <summary>
        /// CV data server local cache data path.
        /// </summary>
        private string localCacheDirPath;

        /// <summary>
        /// This is the in-memory cache that every lookup here reads. RawData hands out this same
        /// instance, and Dispose disposes it.
        /// </summary>
        private ElvaRiaVideo dsLib;

        #endregion
    }

    #endregion

    #region Constructors and Destructors

    public partial class DirectLibraryDataSource
    {
        /// <summary>
        /// Create the data source with its own service container.
        /// </summary>
        /// <param name="parentProvider">Parent service provider.</param>
        public DirectLibraryDataSource(IServiceProvider parentProvider)
        {
            // Services not registered here are looked up in parentProvider.
            services = new ServiceContainer(parentProvider);
            // With constraints off, tables can be filled in any order and only partly, such as one
            // category or a record list without its categories, without key or relation checks
            // failing.
            dsLib = new ElvaRiaVideo { EnforceConstraints = false };
        }
    }

    #endregion

    #region Methods

    public partial class DirectLibraryDataSource
    {
        #region ILibraryDataSource members

        /// <summary>
        /// Get the collection of category objects.
        /// </summary>
        /// <returns>A collection of category objects.</returns>
        public Dictionary<int, T> GetLibraryCategoryList<T>() where T : ICvCategory, new()
        {
            var parentChildList = new Dictionary<int, List<int>>();
            var childParentPair = new Dictionary<int, int>();

            var libraryCategoryHash = new Dictionary<int, T>();
            
            // The root is a placeholder object, not a database row. It is keyed under
            // ROOT_CATEGORY_ID and becomes the top of the tree.
            var newCategory = new T();
            libraryCategoryHash.Add(ROOT_CATEGORY_ID, newCategory);

            // Sorting by title, then by ID for equal titles, fixes the order in which rows are
            // transformed.
            var categoryRows = from r in dsLib.CV_Categories
                                orderby r.CategoryTitle, r.ID ascending
                                select r;

            foreach (var row in categoryRows)
            {
                var category = CvdbReader.TransformCategoryInfo<T>(row, parentChildList, childParentPair);

                // Rows with ID 0 or below and failed transforms are skipped. Add throws on a
                // second key 0, which the root placeholder already holds.
                if ((category != null) && (category.ID > 0))
                {
                    libraryCategoryHash.Add(category.ID, category);
                }
            }

            // Modify the circular referenced category.
            CircularReferenceModify(parentChildList, childParentPair);

            // Links are built only after loops were broken above. With 5→7 and 7→5 left in place,
            // LinkToParentCategory would recurse from 5 to 7 to 5 without end, because Parent is
            // set only after the recursive call returns. LinkToChildCategories would also descend
            // forever.
            foreach (var keyValuePair in libraryCategoryHash)
            {
                LinkToParentCategory(keyValuePair.Value, libraryCategoryHash, childParentPair);
            }

            // Filling Children starts from the placeholder, so this call does not visit categories
            // that cannot be reached from the root's entry in parentChildList.
            LinkToChildCategories(newCategory, libraryCategoryHash, parentChildList);

            return libraryCategoryHash;
        }

        /// <summary>
        /// Get category information by ID.
        /// </summary>
        /// <param name="id">A category ID.</param>
        /// <returns>A category object.</returns>
        public T GetCategoryInfo<T>(int id) where T : ICvCategory, new()
        {
            var childParentPair = new Dictionary<int, int>();
            var category = GetLinkedCategoryInfo<T>(id, childParentPair);

            return category;
        }

        /// <summary>
        /// Get the category permission by category ID.
        /// </summary>
        /// <param name="categoryId">A category ID.</param>
        /// <returns>The permission value in having interger value.</returns>
        public int GetCategoryPermission(int categoryId)
        {
            int permission = 0;

            // Loop in all category.
            ElvaRiaVideo.CV_CategoriesRow categoryRow = (from c in dsLib.CV_Categories where c.ID == categoryId select c).FirstOrDefault();

            if (categoryRow != null)
            {
                permission = categoryRow.PermissionValue;
            }
            else
            {
                // An id with no cached row, the root included, gets the combined permission of all
                // top-level categories.
                permission = GetRootCategoryPermission();
            }

            return permission;
        }

        #endregion

        #region Helper Methods

        /// <summary>
        /// Find all the circular referenced category into a list. Modify the parent category information.
        /// </summary>
        /// <param name="parentChildList">A category's parent and children category list.</param>
        /// <param name="childParentPairList">A category's children and parent category list.</param>
        private void CircularReferenceModify(Dictionary<int, List<int>> parentChildList, Dictionary<int, int> childParentPairList)
        {
            // Get the list of circular referenced category.
            List<int> categoryIdList = new List<int>();

            // This walks up from each category through its parent ids. A walk that meets an id
            // already seen means its ancestry runs into a loop. Every such category is flagged,
            // including one that only leads into a loop: with 3→5, 5→7 and 7→5, all of 3, 5 and 7
            // are moved to the root.
            foreach (var childParent in childParentPairList)
            {
                var childCategoryId = childParent.Key;
                var checkedIdList = new List<int>() {childCategoryId};

                if (IsCircularReferenced(childCategoryId, childParentPairList, checkedIdList))
                {
                    categoryIdList.Add(childCategoryId);
                }
            }

            if (categoryIdList.Count() > 0)
            {
                string message = "circular referenced is found in database. category id(s): ";

                foreach (int num in categoryIdList)
                {
                    message = message + num.ToString() + ", ";
                }

                // Trim drops the trailing ", " left by the loop, so "…: 5, 7, " becomes "…: 5, 7".
                message = message.Trim(new char[] { ',', ' ' });

                // Write message.
                LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(null, message, "{6979D53D-F408-4B6B-B5D6-B78FEBDC7408}");
            }

            // Ids are gathered in a first pass and rewired here because assigning into
            // childParentPairList while the foreach above enumerates it would throw
            // InvalidOperationException. Detecting against the untouched links also lets every
            // member of a loop be flagged before any link is broken.
            foreach (int categoryId in categoryIdList)
            {
                // Removing the child from the list of its old parent stops LinkToChildCategories
                // from reaching it through the loop. Indexing here requires the old parent to have
                // an entry in parentChildList.
                int parentCategoryId = childParentPairList[categoryId];

                if (parentChildList[parentCategoryId].Contains(categoryId))
                {
                    parentChildList[parentCategoryId].Remove(categoryId);
                }

                // Change the circular referenced category to Root category.
                childParentPairList[categoryId] = ROOT_CATEGORY_ID;

                // This assumes parentChildList already holds an entry for the root id, since a
                // missing key throws KeyNotFoundException. The Contains test keeps the child
                // listed once.
                if (!parentChildList[ROOT_CATEGORY_ID].Contains(categoryId))
                {
                    parentChildList[ROOT_CATEGORY_ID].Add(categoryId);
                }
            }
        }

        /// <summary>
        /// Check whether the child category is circular referenced by own parent.
        /// </summary>
        /// <param name="id">Category ID.</param>
        /// <param name="childParentPairList">A category's children and parent category list.</param>
        /// <param name="idList">The list of traced parent category id.</param>
        /// <returns>true: circular referenced, false: not circular referenced</returns>
        private bool IsCircularReferenced(int id, Dictionary<int, int> childParentPairList, List<int> idList)
        {
            if (childParentPairList.ContainsKey(id))
            {
                int parentCategoryId = childParentPairList[id];

                if (idList.Contains(parentCategoryId))
                {
                    return true;
                }

                idList.Add(parentCategoryId);

                return IsCircularReferenced(parentCategoryId, childParentPairList, idList);
            }

            return false;
        }

        /// <summary>
        /// Append object and link it to its patent category obejcts.
        /// </summary>
        /// <param name="category">Library category object.</param>
        /// <param name="libraryCategoryHash">Dictionary of library category objects.</param>
        /// <param name="childParentPair">Dictionary for obtaining library category parent ID.</param>
        /// <returns>A library category object with parent information.</returns>
        private ICvCategory LinkToParentCategory<T>(T category, Dictionary<int, T> libraryCategoryHash, Dictionary<int, int> childParentPair) where T : ICvCategory
        {
            // A non-null Parent marks a category as already linked, so each ancestor chain is
            // walked once across the calling loop. Categories with no entry in childParentPair,
            // the placeholder included, keep a null Parent.
            if ((category.Parent == null) && (childParentPair.ContainsKey(category.ID)))
            {
                int parentCategoryId = childParentPair[category.ID];

                if (libraryCategoryHash.ContainsKey(parentCategoryId))
                {
                    T parentCategory = libraryCategoryHash[parentCategoryId];

                    // Assign its parent category to the object if its parent ID is not 0.
                    if (parentCategoryId > 0)
                    {
                        // The recursive call links the ancestor first and then returns it, so the
                        // chain up to the root is set before this category points at it.
                        category.Parent = LinkToParentCategory(parentCategory, libraryCategoryHash, childParentPair);
                    }
                    else
                    {
                        category.Parent = parentCategory;
                    }
                }
            }

            return category;
        }

        /// <summary>
        /// Link object to all of its children category objects.
        /// </summary>
        /// <param name="parentCategory">Library parent category object.</param>
        /// <param name="libraryCategoryHash">Dictionary of library category objects.</param>
        /// <param name="parentChildList">Dictionary for obtaining library category children ID.</param>
        private void LinkToChildCategories<T>(T parentCategory, Dictionary<int, T> libraryCategoryHash, Dictionary<int, List<int>> parentChildList) where T : ICvCategory
        {
            if (parentChildList.ContainsKey(parentCategory.ID) && (libraryCategoryHash.ContainsKey(parentCategory.ID)))
            {
                foreach (var childCategoryId in parentChildList[parentCategory.ID])
                {
                    if (libraryCategoryHash.ContainsKey(childCategoryId))
                    {
                        T childCategory = libraryCategoryHash[childCategoryId];

                        // The Contains test keeps a child from being added twice to a category.
                        if (!parentCategory.Children.Contains(childCategory))
                        {
                            parentCategory.Children.Add(childCategory);
                        }
                    
                        LinkToChildCategories(childCategory, libraryCategoryHash, parentChildList);
                    }
                }
            }
        }

        /// <summary>
        /// This builds a category and its ancestors afresh from the cached rows on every call, and
        /// the objects are not shared with those from GetLibraryCategoryList. childParentPair is
        /// read after GetSingleCategoryInfo, so a category with no entry there is treated as having
        /// parent 0.
        /// </summary>
        private T GetLinkedCategoryInfo<T>(int categoryId, Dictionary<int, int> childParentPair) where T : ICvCategory, new()
        {
            T category = default(T);

            // get a single category info first.
            category = GetSingleCategoryInfo<T>(categoryId, childParentPair);

            // then link this category with its parent category.
            if ((category != null) && (childParentPair != null))
            {
                int parentCategoryId = 0;

                if (childParentPair.ContainsKey(categoryId))
                {
                    parentCategoryId = childParentPair[categoryId];
                }

                T parentCategory = default(T);

                // A parent already read in this chain (a circular link) gets the placeholder below.
                if (parentCategoryId > 0 && !childParentPair.ContainsKey(parentCategoryId))
                {
                    parentCategory = this.GetLinkedCategoryInfo<T>(parentCategoryId, childParentPair);
                }

                // When the parent id is 0, or its row is not in the cache, a bare object carrying
                // only that ID stands in, so a found category never has a null Parent. For
                // example, a parent 12 that is not loaded gives a placeholder with ID 12.
                if (parentCategory == null)
                {
                    T rootCategory = new T();
                    rootCategory.ID = parentCategoryId;
                    parentCategory = rootCategory;
                }

                category.Parent = parentCategory;
            }

            return category;
        }

        private T GetSingleCategoryInfo<T>(int categoryId, Dictionary<int, int> childParentPair) where T : ICvCategory, new()
        {
            var row = (from c in dsLib.CV_Categories where c.ID == categoryId select c).FirstOrDefault();
            var category = CvdbReader.TransformCategoryInfo<T>(row, null, childParentPair);

            return category;
        }

        private int GetRootCategoryPermission()
        {
            int permission = 0;

            var categoryRows = from c in dsLib.CV_Categories where c.ParentID == 0 select c;

            foreach (ElvaRiaVideo.CV_CategoriesRow row in categoryRows)
            {
                // This is a bitwise OR, so the result holds every bit set on any top-level
                // category: permissions 1 and 4 give 5, and no top-level rows give 0.
                permission |= row.PermissionValue;
            }

            return permission;
        }

        /// <summary>
        /// Get the category home status by category ID.
        /// </summary>
        /// <param name="categoryId">A category ID.</param>
        /// <returns>The home status value in having interger value.</returns>
        public int GetCategoryHomeStatus(int categoryId)
        {
            int status = 0;

            // Loop in all category.
            ElvaRiaVideo.CV_CategoriesRow categoryRow = (from c in dsLib.CV_Categories
                                                           where c.ID == categoryId
                                                           select c).FirstOrDefault();

            // Unlike permission, an unknown id gives 0 rather than a value taken from the top
            // level.
            if (categoryRow != null)
            {
                status = categoryRow.HomeStatus;
            }

            return status;
        }
        #endregion
    }

    #endregion

    #region ICvdbReader interface implementation.

    public partial class DirectLibraryDataSource
    {
        /// <summary>
        /// Load record information from data source.
        /// </summary>
        /// <param name="id">Record ID.</param>
        /// <param name="clkPkg">Record information object.</param>
        void ICvdbReader.LoadRecordInfo(int id, ClkPackage clkPkg)
        {
            InitializePaths();
            ElvaRiaVideosExtension.LoadRecordInfo(this.dsLib, this.binaryDirPath, this.localCacheDirPath, id, clkPkg);
        }

        /// <summary>
        /// Main fields of one cached record (037 reads them after a merge); a record not in the
        /// cache leaves the object as it was.
        /// </summary>
        public void LoadRecordMainInfo(int id, ICvdbRecord record)
        {
            var row = dsLib.CV_Videos.FirstOrDefault(r => r.ID == id);
            if (row != null) CvdbReader.LoadCvDbRecordMainInfo(row, record);
        }

        /// <summary>
        /// Only paths that are still empty are filled, so values set through the properties win.
        /// The fields are assigned directly, bypassing the setters, so no trailing separator is
        /// added and no PropertyChanged is raised.
        /// </summary>
        private void InitializePaths()
        {
            using (var cvNetEx = new CvNetEx())
            {
                if (string.IsNullOrEmpty(this.binaryDirPath))
                {
                    this.binaryDirPath = cvNetEx.GetLibraryServerDataPath();
                }

                if (string.IsNullOrEmpty(this.localCacheDirPath))
                {
                    this.localCacheDirPath = cvNetEx.GetLibraryServerLocalCachePath();

                    if (string.IsNullOrEmpty(this.localCacheDirPath))
                    {
                        // With no separate cache location, the cache is read from the binary data
                        // path.
                        this.localCacheDirPath = this.binaryDirPath;
                    }
                }
            }
        }

        #endregion
    }
    #region Properties

    public partial class DirectLibraryDataSource
    {
        public string DatabaseFilePath
        {
            get { return databaseFilePath; }
            set
            {
                if (databaseFilePath != value)
                {
                    databaseFilePath = value;
                    this.OnPropertyChanged("DatabaseFilePath");
                }
            }
        }

        public string BinaryDirPath
        {
            get { return binaryDirPath; }
            set
            {
                if (binaryDirPath != value)
                {
                    // A null or empty value is ignored, so this path cannot be cleared once set.
                    if (!string.IsNullOrEmpty(value))
                    {
                        binaryDirPath = value;
                        // This leaves exactly one trailing separator: "D:\Lib\\" and "D:\Lib" both
                        // become "D:\Lib\".
                        binaryDirPath = binaryDirPath.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                        this.OnPropertyChanged("BinaryDirPath");
                    }
                }
            }
        }

        public string LocalCacheDirPath
        {
            get { return localCacheDirPath; }
            set
            {
                if (localCacheDirPath != value)
                {
                    // Unlike BinaryDirPath, a null or empty value is stored, which lets
                    // InitializePaths fill it again on the next record load.
                    localCacheDirPath = value;

                    if (!string.IsNullOrEmpty(localCacheDirPath))
                    {
                        localCacheDirPath = localCacheDirPath.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                    }

                    this.OnPropertyChanged("LocalCacheDirPath");
                }
            }
        }

        /// <summary>
        /// ElvaRia data record xml file.
        /// </summary>
        public ElvaRiaVideo RawData
        {
            get { return dsLib; }
        }
    }

    #endregion

    #region Public Methods

    public partial class DirectLibraryDataSource
    {
        /// <summary>
        /// Load all library content.
        /// </summary>
        void ILibraryDataSource.LoadLibraryContent()
        {
            LoadAllLibraryContent();
        }

        /// <summary>
        /// Load all library content.
        /// </summary>
        public void LoadAllLibraryContent()
        {
            // Each table is cleared before it is filled so that Fill does not merge fresh rows
            // with stale ones. The database is opened read-only for loading.
            using (var db = new Database { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                OleDbConnection connection = db.DataConnection;

                // Load database tables.
                RemoveCategoryTable();
                LoadCategoryTable(connection);
                RemoveSeriesTable();
                LoadSeriesTable(connection);
                RemoveRecordTable();
                LoadRecordTable(connection);
                RemoveVideoChapterTable();
                LoadVideoChapterTable(connection);
                RemovePodcastEpisodeTable();
                LoadPodcastEpisodeTable(connection);
                RemoveResourceTable();
                LoadResourceTable(connection);
                RemoveImageFileTable();
                LoadImageFileTable(connection);
                RemoveAudioChapterTable();
                LoadAudioChapterTable(connection);
                RemoveLearningObjectFileTable();
                LoadLearningObjectFileTable(connection);
                RemoveTagTable();
                LoadTagTable(connection);
                RemoveTagMapTable();
                LoadTagMapTable(connection);
            }
        }

        /// <summary>
        /// Clean up library record content.
        /// </summary>
        public void UnloadRecordContent()
        {
            RemoveRecordTable();
        }

        /// <summary>
        /// Load category content.
        /// </summary>
        public void LoadCategoryContent()
        {
            using (var db = new Database { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                OleDbConnection connection = db.DataConnection;

                // Load database tables.
                RemoveCategoryTable();
                LoadCategoryTable(connection);
            }
        }

        public void LoadCategoryContent(int categoryId)
        {
            using (var db = new Database { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                OleDbConnection connection = db.DataConnection;

                // Load database tables.
                RemoveCategoryTable(categoryId);
                LoadCategoryTable(connection, categoryId);
            }
        }

        /// <summary>
        /// Load child category of the input category ID.
        /// </summary>
        /// <param name="categoryId"></param>
        public void LoadChildCategories(int categoryId)
        {
            using (var db = new Database { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                OleDbConnection connection = db.DataConnection;

                // The whole category table is cleared, so afterwards the cache holds only the
                // first-level children of categoryId. GetLibraryCategoryList and permission pushes
                // then see only those.
                RemoveCategoryTable();
                LoadChildCategoryTable(connection, categoryId);   
            }
        }

        /// <summary>
        /// Load child record information of the input category.
        /// </summary>
        /// <param name="categoryId"></param>
        /// <param name="objectType"></param>
        public void LoadChildRecords(int categoryId, ClkPackage.ObjectType objectType)
        {
            using (var db = new Database { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                OleDbConnection connection = db.DataConnection;

                // This replaces every cached record, not only the records of this category.
                RemoveRecordTable();
                LoadChildRecordTable(connection, categoryId, objectType);
            }
        }

        /// <summary>
        /// Remove a category in the data table.
        /// </summary>
        /// <param name="id"></param>
        public void RemoveCategoryContent(int id)
        {
            ElvaRiaVideo.CV_CategoriesRow categoryRow = (from c in dsLib.CV_Categories where c.ID == id select c).FirstOrDefault();

            if (categoryRow != null)
            {
                categoryRow.Delete();
            }

            // AcceptChanges removes the Deleted row from the table. A row left in Deleted state
            // would still be enumerated by the LINQ queries here, and reading its ID throws
            // DeletedRowInaccessibleException. The call also commits pending changes in every
            // other table of the cache.
            dsLib.AcceptChanges();
        }

        /// <summary>
        /// Update category title.
        /// </summary>
        /// <param name="id"></param>
        /// <param name="title"></param>
        public void UpdateCategoryTitle(int id, string title)
        {
            // The database is written before the cache, so if the update throws, the cache keeps
            // the old title.
            using (var db = new Database { DataSource = DatabaseFilePath })
            {
                OleDbConnection conn = db.DataConnection;
                this.UpdateCategoryTitle(conn, id, title);
            }

            this.UpdateCategoryTitleInCache(id, title);
        }

        /// <summary>
        /// Check whether category title is changed or not.
        /// </summary>
        /// <param name="id"></param>
        /// <param name="title"></param>
        /// <returns></returns>
        public bool IsCategoryTitleChanged(int id, string title)
        {
            ElvaRiaVideo.CV_CategoriesRow categoryRow = (from c in dsLib.CV_Categories where c.ID == id select c).FirstOrDefault();

            // An id that is not in the cache counts as unchanged.
            return ((categoryRow != null) && (categoryRow.CategoryTitle != title));
        }

        /// <summary>
        /// Add a new category to database.
        /// </summary>
        /// <param name="parentId">New category parent ID.</param>
        /// <param name="title">new category title.</param>
        /// <param name="permission"></param>
        /// <param name="homeStatus"></param>
        public int AddNewCategory(int parentId, string title, int permission, int homeStatus)
        {
            using (var db = new Database { DataSource = DatabaseFilePath })
            {
                // A separate dataset holds only the new row, so db.Update sends nothing from the
                // cache.
                using (var record = new ElvaRiaVideo { EnforceConstraints = false })
                {
                    // Add a new category first.
                    ElvaRiaVideo.CV_CategoriesRow newCategoryRow = record.CV_Categories.NewCV_CategoriesRow();
                    newCategoryRow.ParentID = parentId;
                    newCategoryRow.CategoryTitle = title;
                    newCategoryRow.PermissionValue = permission;
                    newCategoryRow.HomeStatus = homeStatus;

                    record.CV_Categories.AddCV_CategoriesRow(newCategoryRow);
                    DataSet recordSet = record;
                    db.Update(ref recordSet, record.CV_Categories.TableName);
                    int newCategoryId = newCategoryRow.ID;

                    // Update the change in the datasource.
                    OleDbConnection conn = db.DataConnection;
                    // The cache gets the row as stored in the database, looked up by the new ID.
                    LoadCategoryTable(conn, newCategoryId);

                    return newCategoryId;
                }
            }
        }

        /// <summary>
        /// Move a category and all its subsequent object into a category as its child category.
        /// </summary>
        /// <param name="sourceId">Source category ID.</param>
        /// <param name="destinationId">Target category ID.</param>
        /// <param name="permission"></param>
        /// <param name="homeStatus"></param>
        public void MoveCategory(int sourceId, int destinationId, int permission, int homeStatus)
        {
            using (var db = new Database { DataSource = DatabaseFilePath })
            {
                OleDbConnection conn = db.DataConnection;
                UpdateCategoryParentCategory(conn, sourceId, destinationId, permission, homeStatus);
            }

            this.UpdateCategoryParentCategoryInCache(sourceId, destinationId, permission, homeStatus);
        }

        /// <summary>
        /// Merge the source category into the destination category. The source 
        /// category will be deleted after the merge.
        /// </summary>
        /// <param name="sourceId"></param>
        /// <param name="destinationId"></param>
        /// <param name="permission"></param>
        public void MergeCategories(int sourceId, int destinationId, int permission)
        {
            using (var db = new Database { DataSource = DatabaseFilePath })
            {
                OleDbConnection conn = db.DataConnection;
                this.MergeCategories(conn, sourceId, destinationId, permission);
            }

            this.MergeCategoriesInCache(sourceId, destinationId, permission);
        }

        /// <summary>
        /// Get the category parent ID in a category object.
        /// </summary>
        /// <param name="categoryId"></param>
        /// <returns></returns>
        public int GetParentCategory(int categoryId)
        {
            using (var db = new Database { DataSource = DatabaseFilePath })
            {
                OleDbConnection conn = db.DataConnection;
                return this.GetParentCategory(conn, categoryId);
            }
        }


        #endregion

        #region Private methods

        # region Cache data manipulation methods

        /// <summary>
        /// Remove Category table content.
        /// </summary>
        private void RemoveCategoryTable()
        {
            this.dsLib.CV_Categories.Clear();
        }

        private void RemoveCategoryTable(int id)
        {
            ElvaRiaVideo.CV_CategoriesRow categoryRow = (from c in dsLib.CV_Categories 
                                                           where c.ID == id select c).FirstOrDefault();

            if (categoryRow != null)
            {
                categoryRow.Delete();
            }

            // The row is accepted away for the same reason, so queries on ID do not hit a deleted
            // row before the refill.
            dsLib.AcceptChanges();
        }

        /// <summary>
        /// Load Category table.
        /// </summary>
        /// <param name="conn"></param>
        private void LoadCategoryTable(OleDbConnection conn)
        {
            string selectSql = "SELECT * FROM CV_Categories;";
            conn.Fill(dsLib, dsLib.CV_Categories.TableName, selectSql);
        }

        private void LoadCategoryTable(OleDbConnection conn, int id)
        {
            string selectSql = string.Format("SELECT * FROM CV_Categories WHERE ID={0};", id);
            conn.Fill(dsLib, dsLib.CV_Categories.TableName, selectSql);
        }
        
        /// <summary>
        /// Load 1st level child category of the input category.
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="id"></param>
        private void LoadChildCategoryTable(OleDbConnection conn, int id)
        {
            string selectSql = string.Format("SELECT a.* FROM CV_Categories a WHERE a.ParentID={0} ORDER BY a.CategoryTitle, a.ID ASC;", id);
            conn.Fill(dsLib, dsLib.CV_Categories.TableName, selectSql);
        }

        /// <summary>
        /// Load all record in a category.
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="id"></param>
        /// <param name="objectType"></param>
        private void LoadChildRecordTable(OleDbConnection conn, int id, ClkPackage.ObjectType objectType)
        {
            // Only ID, CategoryID and VideoTitle are filled. The other columns of those rows stay
            // DBNull, and typed row properties for them throw StrongTypingException.
            string selectSql = string.Format("SELECT b.ID, b.CategoryID, b.VideoTitle FROM CV_Categories a, CV_Videos b " +
                                             "WHERE a.ID=b.CategoryID AND a.ID={0} AND b.ObjectTypeID={1} " +
                                             "ORDER BY b.VideoTitle, b.ID ASC;", id, (int)objectType);
            conn.Fill(dsLib, dsLib.CV_Videos.TableName, selectSql);
        }

        /// <summary>
        /// Update category title
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="id"></param>
        /// <param name="title"></param>
        private void UpdateCategoryTitle(OleDbConnection conn, int id, string title)
        {
            // Apostrophes are doubled so the title stays inside the SQL literal: Tom's becomes
            // 'Tom''s'.
            string updateSql = string.Format("UPDATE CV_Categories SET CategoryTitle='{0}' WHERE ID={1};", title.Replace("'", "''"), id);
            conn.ExecuteNonQuery(updateSql);
        }

        /// <summary>
        /// Update category title in local cache.
        /// </summary>
        /// <param name="id"></param>
        /// <param name="title"></param>
        private void UpdateCategoryTitleInCache(int id, string title)
        {
            ElvaRiaVideo.CV_CategoriesRow categoryRow = (from r in dsLib.CV_Categories where r.ID == id select r).FirstOrDefault();

            if (categoryRow != null)
            {
                categoryRow.CategoryTitle = title;
                // Accepting the row keeps it Unchanged, since the database already holds the new
                // title.
                categoryRow.AcceptChanges();
            }
        }

        /// <summary>
        /// Assign a category as the parent category of another category.
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="categoryId"></param>
        /// <param name="parentCategoryId"></param>
        /// <param name="permission"></param>
        /// <param name="homeStatus"></param>
        private void UpdateCategoryParentCategory(OleDbConnection conn, int categoryId, int parentCategoryId, int permission, int homeStatus)
        {
            string updateSql = null;
            List<string> sqlList = new List<string>();
            // The parent change and all flag updates are collected in one list and handed to a
            // single ExecuteNonQuery call.
            updateSql = string.Format("UPDATE CV_Categories SET ParentID={0} WHERE ID={1};", parentCategoryId, categoryId); sqlList.Add(updateSql);

            // Update record/category permission
            this.GeneratePermissionUpdateQueryForCategories(sqlList, categoryId, permission);

            // Update record home status
            if (homeStatus > 0)
            {
                // HomeStatus is treated as bit flags. Dividing by the flag and taking MOD 2 reads
                // the bit at the flag's position, and the flag is added only when that bit is 0,
                // so it is set once and never carries into the next bit. With HomeStatus 5 and
                // flag 2: 5 \ 2 = 2, MOD 2 = 0, so it becomes 7. With HomeStatus 6 the bit is
                // already set and the row is left alone. This works when the flag is a single
                // power of two. A homeStatus of 0 skips these statements, and flags are only ever
                // added here, never cleared.
                updateSql = string.Format("UPDATE CV_Categories SET HomeStatus = HomeStatus + {0} WHERE ID={1} AND " +
                                            "(HomeStatus \\ {0}) MOD 2 = 0;", homeStatus, categoryId); sqlList.Add(updateSql);
                this.GenerateHomeStatusUpdateQueryForCategories(sqlList, categoryId, homeStatus);
            }

            conn.ExecuteNonQuery(sqlList);
        }

        /// <summary>
        /// Permission is overwritten, not combined, on the records and on their audio chapters,
        /// image files, learning object files, podcast episodes, video chapters and resources. Each
        /// child table joins to the record by its own key column.
        /// </summary>
        private void GeneratePermissionUpdateQueryForCategoryRecords(List<string> sqlList, int categoryId, int permission)
        {
            string updateSql = null;

            // Find the record belonged to the category
            updateSql = string.Format("UPDATE CV_Categories a, CV_Videos b SET b.PermissionValue={0} WHERE a.ID={1} AND a.ID=b.CategoryID;", permission, categoryId); sqlList.Add(updateSql);

            // Find all audio chapters, image files, learning object files, podcast episodes, video chapters and resources belonged to the record
            updateSql = string.Format("UPDATE CV_Categories a, CV_Videos b, CV_AudioChapters c SET c.PermissionValue={0} WHERE " +
                "a.ID={1} AND a.ID=b.CategoryID AND b.ID=c.AudioID;", permission, categoryId); sqlList.Add(updateSql);
            updateSql = string.Format("UPDATE CV_Categories a, CV_Videos b, CV_ImageFiles c SET c.PermissionValue={0} WHERE " +
                "a.ID={1} AND a.ID=b.CategoryID AND b.ID=c.ImageID;", permission, categoryId); sqlList.Add(updateSql);
            updateSql = string.Format("UPDATE CV_Categories a, CV_Videos b, CV_LearningObjectFiles c SET c.PermissionValue={0} WHERE " +
                "a.ID={1} AND a.ID=b.CategoryID AND b.ID=c.LearningObjectID;", permission, categoryId); sqlList.Add(updateSql);
            updateSql = string.Format("UPDATE CV_Categories a, CV_Videos b, CV_PodcastEpisodes c SET c.PermissionValue={0} WHERE " +
                "a.ID={1} AND a.ID=b.CategoryID AND b.ID=c.VideoID;", permission, categoryId); sqlList.Add(updateSql);
            updateSql = string.Format("UPDATE CV_Categories a, CV_Videos b, CV_VideoChapters c SET c.PermissionValue={0} WHERE " +
                "a.ID={1} AND a.ID=b.CategoryID AND b.ID=c.VideoID;", permission, categoryId); sqlList.Add(updateSql);
            updateSql = string.Format("UPDATE CV_Categories a, CV_Videos b, CV_Resources c SET c.PermissionValue={0} WHERE " +
                "a.ID={1} AND a.ID=b.CategoryID AND b.ID=c.VideoID;", permission, categoryId); sqlList.Add(updateSql);
        }

        private void GenerateHomeStatusUpdateQueryForCategoryRecords(List<string> sqlList, int categoryId, int homeStatus)
        {
            string updateSql = null;

            // Update record home status
            if (homeStatus > 0)
            {
                // This uses the same bit test as for the category. Each record in the category
                // gets the flag added only where its bit is still clear, so repeating the move
                // leaves the value unchanged.
                updateSql = string.Format("UPDATE CV_Categories a, CV_Videos b SET b.HomeStatus = b.HomeStatus + {0} WHERE " +
                                            "a.ID={1} AND a.ID=b.CategoryID AND " +
                                            "(b.HomeStatus \\ {0}) MOD 2 = 0;", homeStatus, categoryId); sqlList.Add(updateSql);
            }
        }

        /// <summary>
        /// Statements are added depth-first: the category's own update, then the full set for each
        /// sub-category, then the updates for the category's records. Each category contributes 8
        /// statements (1 category, 1 record and 6 record child tables), so a category with two leaf
        /// sub-categories yields 24. Sub-categories come from the cached table, so any not loaded
        /// into dsLib are not reached in the database either.
        /// </summary>
        private void GeneratePermissionUpdateQueryForCategories(List<string> sqlList, int categoryId, int permission)
        {
            string updateSql = null;

            // Update the category; one met again through a circular parent chain is not walked twice
            updateSql = string.Format("UPDATE CV_Categories SET PermissionValue={0} WHERE ID={1};", permission, categoryId);
            if (sqlList.Contains(updateSql)) return;
            sqlList.Add(updateSql);

            // Recursively iterate the sub-categories
            var categoryRows = from c in dsLib.CV_Categories where c.ParentID.Equals(categoryId) select c;

            foreach (var row in categoryRows)
            {
                int id = row.ID;
                GeneratePermissionUpdateQueryForCategories(sqlList, id, permission);
            }

            // Update the records within the categories
            this.GeneratePermissionUpdateQueryForCategoryRecords(sqlList, categoryId, permission);
        }
        #endregion

        #endregion
    }

    #region IDisposable, IServiceProvider, INotifyPropertyChanged Members

    public partial class DirectLibraryDataSource
    {
        /// <summary>
        /// Dispose the data source connection
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            // Dispose(true) has already done the cleanup, so the finalizer need not run.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Clean up the resource belong to this object.
        /// </summary>
        /// <param name="disposing">True - clean up both managed and 
        /// unmanaged resources; False - only clean up unmanaged 
        /// resources</param>
        protected virtual void Dispose(bool disposing)
        {
            // The flag makes repeated Dispose calls no-ops. Each disposal is wrapped on its own so
            // that a failure in one does not skip the other.
            if (!disposed)
            {
                // clean up record xml file
                try
                {
                    this.dsLib.Dispose();
                }
                catch
                {
                }

                // clean up service container
                try
                {
                    this.services.Dispose();
                }
                catch
                {
                }

                disposed = true;
            }
        }

        /// <summary>
        /// To destroy the object
        /// </summary>
        ~DirectLibraryDataSource()
        {
            Dispose(false);
        }

        /// <summary>
        /// Get the service provider object.
        /// </summary>
        /// <param name="serviceType"></param>
        /// <returns></returns>
        object IServiceProvider.GetService(Type serviceType)
        {
            // After construction the container is always set, so null is returned only if that
            // assignment never happened.
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Occurs when a property value changes.
        /// </summary>
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raises this object's System.ComponentModel.PropertyChanged event.
        /// </summary>
        /// <param name="propertyName">the affected property that changed value.</param>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (this.PropertyChanged != null)
            {
                this.PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }

    #endregion
}
