/*
 * Keeps an Access database, reached through OleDb, in step with an in-memory typed dataset (dsLib)
 * for a video library. It loads categories, series, videos, chapters, resources and audio chapters
 * into the dataset, and it sets or clears flags packed into the integer HomeStatus columns of
 * categories and videos. Each public write opens a writable Database on DatabaseFilePath, runs its
 * SQL and disposes it, and only then applies the same change to the cached row, so a statement
 * that throws leaves the cache untouched. HomeStatus is handled as a bit field: a flag value such
 * as 1 or 4 is tested with integer division and MOD 2, added only when its bit is clear and
 * subtracted only when it is set, so repeating a call changes nothing. GetLibraryCategoryList
 * builds a parent/child tree from the cached categories and moves categories caught in parent
 * cycles under the root.
 */
using System.Data;
using System.Linq;

namespace ElvaRia.Data.Local {
    
    
    public class DirectLibraryOnlineManagerDataSource : ElvaRia.Data.Local.Controllers.DirectLibraryOnlineDataSourceBase {
        
        private const string SelectRecordsHavingLinksCount = @"
				SELECT COUNT(b.ID) 
				FROM CV_Videos b 
				WHERE b.ID=@recordId 
					AND b.HomeURL <> '' AND b.HomeURL IS NOT NULL AND b.HomeEmbeddedLink <> '' AND b.HomeEmbeddedLink IS NOT NULL 
					AND (b.HomeStatus \ @syncStatus) MOD 2 = 1 
					AND (b.HomeStatus \ @uploadStatus) MOD 2 = 1;
				";
        
        /// <summary>
        /// Format template where {0} is the flag and {1} the record ID. The MOD 2=0 guard adds the
        /// flag only while its bit is clear, so HomeStatus 1 with flag 4 becomes 5, and a second
        /// run leaves 5 unchanged.
        /// </summary>
        private const string UpdateHomeStatus = @"
				UPDATE CV_Videos 
				SET HomeStatus=HomeStatus+{0} 
				WHERE ID={1} AND (HomeStatus\{0}) MOD 2=0;
				";
        
        private const string UpdateRecordLinks = @"
				UPDATE CV_Videos 
				SET HomeURL=@directLink, HomeEmbeddedLink=@htmlLink 
				WHERE ID=@id;
				";
        
        public DirectLibraryOnlineManagerDataSource(System.IServiceProvider parentProvider) : 
                base(parentProvider) {
        }
        
        /// <summary>
        /// Follows the dispose pattern of the base class and passes false to show the call comes
        /// from the finalizer rather than from Dispose().
        /// </summary>
        ~DirectLibraryOnlineManagerDataSource() {
            this.Dispose(false);
        }
        
        /// <summary>
        /// Sets or clears the flag on the category and on every ID returned by
        /// GetCategoryCascadeIdList. The database is written first, and the cache is updated only
        /// after the connection has been disposed.
        /// </summary>
        public void UpdateCategoriesHomeStatusCascade(int categoryId, int homeStatus, bool set) {
            using (ElvaRiaPackageUtil.Database db = new ElvaRiaPackageUtil.Database() { DataSource = this.DatabaseFilePath }) {
                System.Data.OleDb.OleDbConnection conn = db.DataConnection;
                this.UpdateCategoriesHomeStatusCascade(conn, categoryId, homeStatus, set);
            }
            this.UpdateCategoriesHomeStatusInCacheCascade(categoryId, homeStatus, set);
        }
        
        /// <summary>
        /// Gives each category whose HomeStatus is NULL a value with flag 1 set. A read-only pass
        /// collects their IDs and returns early when there are none, so no writable connection is
        /// opened without need.
        /// </summary>
        public void UpdateNewCategoryHomeStatus() {
            System.Collections.Generic.List<int> categoryList = null;
            using (ElvaRiaPackageUtil.Database db = new ElvaRiaPackageUtil.Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath }) {
                System.Data.OleDb.OleDbConnection conn = db.DataConnection;
                categoryList = this.GetNewCategoryList(conn);
                if ((categoryList.Count <= 0)) {
                    return;
                }
            }
            using (ElvaRiaPackageUtil.Database db = new ElvaRiaPackageUtil.Database() { DataSource = this.DatabaseFilePath }) {
                System.Data.OleDb.OleDbConnection conn = db.DataConnection;
                foreach (int id in categoryList) {
                    // Must run before the set update. For a NULL HomeStatus, the bit test in that
                    // update's WHERE clause yields NULL rather than true, so the row would be
                    // skipped.
                    FillNullCategoryHomeStatus(conn, id);
                    this.UpdateCategoryHomeStatus(conn, id, 1, true);
                }
            }
            // The cache repeats the same two steps for each ID once the database connection is
            // closed.
            foreach (int id in categoryList) {
                this.FillNullCategoryHomeStatusInCache(id);
                this.UpdateCategoryHomeStatusInCache(id, 1, true);
            }
        }
        
        /// <summary>
        /// All statements for the cascade are gathered first and handed to ExecuteNonQuery as one
        /// list.
        /// </summary>
        private void UpdateCategoriesHomeStatusCascade(System.Data.OleDb.OleDbConnection conn, int categoryId, int homeStatus, bool set) {
            System.Collections.Generic.List<string> sqlList = new System.Collections.Generic.List<string>();
            this.GenerateHomeStatusUpdateQueriesForCategoriesCascade(sqlList, categoryId, homeStatus, set);
            conn.ExecuteNonQuery(sqlList);
        }
        
        private void GenerateHomeStatusUpdateQueriesForCategoriesCascade(System.Collections.Generic.List<string> sqlList, int categoryId, int homeStatus, bool set) {
            foreach (int id in this.GetCategoryCascadeIdList(categoryId)) {
                string sqlStatement = this.GenerateHomeStatusUpdateQueryForCategory(id, homeStatus, set);
                sqlList.Add(sqlStatement);
            }
        }
        
        private void UpdateCategoriesHomeStatusInCacheCascade(int categoryId, int homeStatus, bool set) {
            foreach (int id in this.GetCategoryCascadeIdList(categoryId)) {
                this.UpdateCategoryHomeStatusInCache(id, homeStatus, set);
            }
        }
        
        /// <summary>
        /// Opens the connection itself and closes it in finally, so it is closed even if the reader
        /// throws. An empty list means no category needs a starting value.
        /// </summary>
        private System.Collections.Generic.List<int> GetNewCategoryList(System.Data.OleDb.OleDbConnection conn) {
            string sqlStatement = null;
            System.Collections.Generic.List<int> categoryList = new System.Collections.Generic.List<int>();
            sqlStatement = "SELECT ID FROM CV_Categories WHERE HomeStatus IS NULL;";
            try {
                conn.Open();
                using (System.Data.OleDb.OleDbCommand cmd = new System.Data.OleDb.OleDbCommand(sqlStatement, conn)) {
                    using (System.Data.OleDb.OleDbDataReader reader = cmd.ExecuteReader()) {
                        while (reader.Read()) {
                            int id = reader.GetValue<int>("ID");
                            categoryList.Add(id);
                        }
                    }
                }
            }
            finally {
                conn.Close();
            }
            return categoryList;
        }
        
        private void UpdateCategoryHomeStatus(System.Data.OleDb.OleDbConnection conn, int categoryId, int homeStatus, bool set) {
            string sqlStatement = this.GenerateHomeStatusUpdateQueryForCategory(categoryId, homeStatus, set);
            conn.ExecuteNonQuery(sqlStatement);
        }
        
        /// <summary>
        /// Builds one Jet UPDATE for the category. Setting adds the flag only where its bit is
        /// clear, and clearing subtracts it only where it is set. So HomeStatus 5 with flag 4
        /// becomes 1 on clear and stays 5 on set. `\\` in the C# string yields Jet's integer
        /// division operator.
        /// </summary>
        private string GenerateHomeStatusUpdateQueryForCategory(int categoryId, int homeStatus, bool set) {
            string sqlStatement = null;
            if (set) {
                sqlStatement = string.Format("UPDATE CV_Categories SET HomeStatus=HomeStatus+{0} WHERE ID={1} AND (HomeStatus\\{0}) MOD 2=0;", homeStatus, categoryId);
            }
            else {
                sqlStatement = string.Format("UPDATE CV_Categories SET HomeStatus=HomeStatus-{0} WHERE ID={1} AND (HomeStatus\\{0}) MOD 2=1;", homeStatus, categoryId);
            }
            return sqlStatement;
        }
        
        /// <summary>
        /// Cache counterpart of the category update, doing the same bit test with C# integer
        /// division; a row that is not cached is ignored. AcceptChanges marks the row unchanged
        /// because its value already matches the database.
        /// </summary>
        private void UpdateCategoryHomeStatusInCache(int categoryId, int homeStatus, bool set) {
            ElvaRiaPackageUtil.ElvaRiaVideo.CV_CategoriesRow dr = this.dsLib.CV_Categories.FirstOrDefault(c => (c.ID == categoryId));
            if ((dr == null)) {
                return;
            }
            if (set) {
                if ((((dr.HomeStatus / homeStatus) 
                            % 2) 
                            == 0)) {
                    dr.HomeStatus = (dr.HomeStatus + homeStatus);
                    dr.AcceptChanges();
                }
            }
            else if ((((dr.HomeStatus / homeStatus) 
                        % 2) 
                        == 1)) {
                dr.HomeStatus = (dr.HomeStatus - homeStatus);
                dr.AcceptChanges();
            }
        }
        
        /// <summary>
        /// Returns every cached category keyed by ID, plus a new root object under
        /// ROOT_CATEGORY_ID, wired into a tree. Rows are read in title-then-ID order, so children
        /// are collected in that order. Rows that transform to null, or to an ID of zero or less,
        /// are left out.
        /// </summary>
        public System.Collections.Generic.Dictionary<int, T> GetLibraryCategoryList<T>() where T : ElvaRiaPackageUtil.ICvCategory, new() {
            System.Collections.Generic.Dictionary<int, System.Collections.Generic.List<int>> parentChildList = new System.Collections.Generic.Dictionary<int, System.Collections.Generic.List<int>>();
            System.Collections.Generic.Dictionary<int, int> childParentPairList = new System.Collections.Generic.Dictionary<int, int>();
            System.Collections.Generic.Dictionary<int, T> libraryCategoryHash = new System.Collections.Generic.Dictionary<int, T>();
            T rootCategory = new T();
            libraryCategoryHash.Add(ROOT_CATEGORY_ID, rootCategory);
            foreach (ElvaRiaPackageUtil.ElvaRiaVideo.CV_CategoriesRow categoryRow in (from categoryRow in this.dsLib.CV_Categories
                        orderby categoryRow.CategoryTitle, categoryRow.ID
                        select categoryRow)) {
                // TransformCategoryInfo receives both relation maps, which the later steps read as
                // parent-to-children and child-to-parent.
                T category = ElvaRiaPackageUtil.CvdbReader.TransformCategoryInfo<T>(categoryRow, parentChildList, childParentPairList);
                if (((category != null) 
                            && (category.ID > 0))) {
                    // Dictionary.Add throws ArgumentException if two rows give the same ID.
                    libraryCategoryHash.Add(category.ID, category);
                }
            }
            // Cycles are broken before any linking, so the recursive walks below come to an end.
            this.CircularReferenceModify(parentChildList, childParentPairList);
            foreach (System.Collections.Generic.KeyValuePair<int, T> pair in libraryCategoryHash) {
                this.LinkToParentCategory<T>(pair.Value, libraryCategoryHash, childParentPairList);
            }
            // Children are attached only by descending from the root. A category whose parent ID
            // is not in the hash stays out of every Children list, though it is still returned.
            this.LinkToChildCategories<T>(rootCategory, libraryCategoryHash, parentChildList);
            return libraryCategoryHash;
        }
        
        /// <summary>
        /// Flags every child whose parent chain revisits an ID, logs all flagged IDs in one
        /// message, then moves each flagged category under the root in both maps. A category whose
        /// chain only leads into a cycle is flagged too: with 5→3, 3→4, 4→3, the walk from 5 visits
        /// 5, 3, 4 and meets 3 again. Expects parentChildList to hold entries for the root and for
        /// each flagged category's old parent.
        /// </summary>
        private void CircularReferenceModify(System.Collections.Generic.Dictionary<int, System.Collections.Generic.List<int>> parentChildList, System.Collections.Generic.Dictionary<int, int> childParentPairList) {
            System.Collections.Generic.List<int> circularRefererIdList = new System.Collections.Generic.List<int>();
            foreach (System.Collections.Generic.KeyValuePair<int, int> pair in childParentPairList) {
                int childId = pair.Key;
                System.Collections.Generic.List<int> idList = new System.Collections.Generic.List<int>(new int[] {
                            childId});
                if (this.IsCircularReferenced(childId, childParentPairList, idList)) {
                    circularRefererIdList.Add(childId);
                }
            }
            if ((circularRefererIdList.Count() > 0)) {
                string msg = "circular referenced is found in database. category id(s): ";
                foreach (int id in circularRefererIdList) {
                    msg = (msg + (id.ToString() + ", "));
                }
                // Removes the trailing ", " left by the loop.
                msg = msg.Trim(new char[] {
                            ',',
                            ' '});
                ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(null, msg, "{6979D53D-F408-4B6B-B5D6-B78FEBDC7408}");
            }
            foreach (int circularRefererId in circularRefererIdList) {
                int parentId = childParentPairList[circularRefererId];
                if (parentChildList[parentId].Contains(circularRefererId)) {
                    parentChildList[parentId].Remove(circularRefererId);
                }
                childParentPairList[circularRefererId] = ROOT_CATEGORY_ID;
                if (!parentChildList[ROOT_CATEGORY_ID].Contains(circularRefererId)) {
                    parentChildList[ROOT_CATEGORY_ID].Add(circularRefererId);
                }
            }
        }
        
        /// <summary>
        /// Walks up one parent per call and adds each parent ID to idList. Returns true as soon as
        /// a parent is already in the list, and false when an ID has no parent entry. Each step
        /// either adds a new ID or stops, so the recursion ends.
        /// </summary>
        private bool IsCircularReferenced(int id, System.Collections.Generic.Dictionary<int, int> childParentPairList, System.Collections.Generic.List<int> idList) {
            if (childParentPairList.ContainsKey(id)) {
                int pid = childParentPairList[id];
                if (idList.Contains(pid)) {
                    return true;
                }
                else {
                    idList.Add(pid);
                    return this.IsCircularReferenced(pid, childParentPairList, idList);
                }
            }
            else {
                return false;
            }
        }
        
        /// <summary>
        /// Sets Parent only when it is still null and a parent ID is known, then returns the
        /// category itself. For a positive parent ID it first links that parent upward recursively
        /// and uses the returned object, so the whole chain up to the root is resolved. A parent ID
        /// of zero or less is assigned directly, without recursing.
        /// </summary>
        private ElvaRiaPackageUtil.ICvCategory LinkToParentCategory<T>(T category, System.Collections.Generic.Dictionary<int, T> libraryCategoryHash, System.Collections.Generic.Dictionary<int, int> childParentPair) where T : ElvaRiaPackageUtil.ICvCategory {
            if (((category.Parent == null) 
                        && childParentPair.ContainsKey(category.ID))) {
                int parentId = childParentPair[category.ID];
                if (libraryCategoryHash.ContainsKey(parentId)) {
                    T parentCategory = libraryCategoryHash[parentId];
                    if ((0 < parentId)) {
                        category.Parent = this.LinkToParentCategory<T>(parentCategory, libraryCategoryHash, childParentPair);
                    }
                    else {
                        category.Parent = parentCategory;
                    }
                }
            }
            return category;
        }
        
        /// <summary>
        /// Depth-first walk that adds each known child to Children once. It relies on cycles having
        /// been broken first; otherwise the recursion would not end.
        /// </summary>
        private void LinkToChildCategories<T>(T parentCategory, System.Collections.Generic.Dictionary<int, T> libraryCategoryHash, System.Collections.Generic.Dictionary<int, System.Collections.Generic.List<int>> parentChildList) where T : ElvaRiaPackageUtil.ICvCategory {
            if ((parentChildList.ContainsKey(parentCategory.ID) 
                        && libraryCategoryHash.ContainsKey(parentCategory.ID))) {
                foreach (int childId in parentChildList[parentCategory.ID]) {
                    if (libraryCategoryHash.ContainsKey(childId)) {
                        T childCategory = libraryCategoryHash[childId];
                        if (!parentCategory.Children.Contains(childCategory)) {
                            parentCategory.Children.Add(childCategory);
                        }
                        this.LinkToChildCategories<T>(childCategory, libraryCategoryHash, parentChildList);
                    }
                }
            }
        }
        
        /// <summary>
        /// Writes the database first; the cache is touched only if that write did not throw.
        /// </summary>
        public void UpdateRecordHomeStatus(int recordId, int homeStatus, bool set) {
            using (ElvaRiaPackageUtil.Database db = new ElvaRiaPackageUtil.Database() { DataSource = this.DatabaseFilePath }) {
                System.Data.OleDb.OleDbConnection conn = db.DataConnection;
                this.UpdateRecordHomeStatus(conn, recordId, homeStatus, set);
            }
            this.UpdateRecordHomeStatusInCache(recordId, homeStatus, set);
        }
        
        /// <summary>
        /// Opens the database read-only and returns true when the SQL count for the record is above
        /// zero.
        /// </summary>
        public bool DoesRecordHaveLinks(int recordId) {
            using (ElvaRiaPackageUtil.Database db = new ElvaRiaPackageUtil.Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath }) {
                System.Data.OleDb.OleDbConnection conn = db.DataConnection;
                return (this.GetRecordsHavingLinksCount(conn, recordId) > 0);
            }
        }
        
        /// <summary>
        /// Stores the two links and sets flag 4 in the database, then mirrors both in the cache.
        /// </summary>
        public void UpdateRecordHomeLinks(int recordId, string directLink, string htmlLink) {
            using (ElvaRiaPackageUtil.Database db = new ElvaRiaPackageUtil.Database() { DataSource = this.DatabaseFilePath }) {
                System.Data.OleDb.OleDbConnection conn = db.DataConnection;
                this.UpdateRecordHomeLinks(conn, recordId, directLink, htmlLink);
            }
            this.UpdateRecordHomeLinksInCache(recordId, directLink, htmlLink);
        }
        
        /// <summary>
        /// On set, the first statement turns a NULL HomeStatus into exactly the flag. The second
        /// statement then finds the bit already set and leaves the row alone, while non-NULL rows
        /// get the flag added only if it is clear. Clearing has no NULL step, so a NULL row stays
        /// NULL.
        /// </summary>
        private void UpdateRecordHomeStatus(System.Data.OleDb.OleDbConnection conn, int recordId, int homeStatus, bool set) {
            string sqlStatement = null;
            if (set) {
                System.Collections.Generic.List<string> sqlList = new System.Collections.Generic.List<string>();
                sqlStatement = string.Format("UPDATE CV_Videos SET HomeStatus={0} WHERE ID={1} AND HomeStatus IS NULL;", homeStatus, recordId);
                sqlList.Add(sqlStatement);
                sqlStatement = string.Format("UPDATE CV_Videos SET HomeStatus=HomeStatus+{0} WHERE ID={1} AND (HomeStatus\\{0}) MOD 2=0;", homeStatus, recordId);
                sqlList.Add(sqlStatement);
                conn.ExecuteNonQuery(sqlList);
            }
            else {
                sqlStatement = string.Format("UPDATE CV_Videos SET HomeStatus=HomeStatus-{0} WHERE ID={1} AND (HomeStatus\\{0}) MOD 2=1;", homeStatus, recordId);
                conn.ExecuteNonQuery(sqlStatement);
            }
        }
        
        /// <summary>
        /// Mirrors the record update in the cache with the same bit test; a row that is not cached
        /// is ignored.
        /// </summary>
        private void UpdateRecordHomeStatusInCache(int recordId, int homeStatus, bool set) {
            ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow recordRow = this.dsLib.CV_Videos.FirstOrDefault(c => (c.ID == recordId));
            if ((recordRow == null)) {
                return;
            }
            if (set) {
                if ((((recordRow.HomeStatus / homeStatus) 
                            % 2) 
                            == 0)) {
                    recordRow.HomeStatus = (recordRow.HomeStatus + homeStatus);
                    recordRow.AcceptChanges();
                }
            }
            else if ((((recordRow.HomeStatus / homeStatus) 
                        % 2) 
                        == 1)) {
                recordRow.HomeStatus = (recordRow.HomeStatus - homeStatus);
                recordRow.AcceptChanges();
            }
        }
        
        private int GetRecordsHavingLinksCount(System.Data.OleDb.OleDbConnection conn, int recordId) {
            // Values bound to @syncStatus and @uploadStatus. The list order recordId, syncStatus,
            // uploadStatus matches the order in which the placeholders appear in the SQL, which is
            // how the OleDb provider binds them.
            int syncStatus = 1;
            int uploadStatus = 4;
            string selectSql = SelectRecordsHavingLinksCount;
            System.Collections.Generic.List<System.Data.OleDb.OleDbParameter> parameters = new System.Collections.Generic.List<System.Data.OleDb.OleDbParameter>(new System.Data.OleDb.OleDbParameter[] {
                        new System.Data.OleDb.OleDbParameter("@recordId", recordId),
                        new System.Data.OleDb.OleDbParameter("@syncStatus", syncStatus),
                        new System.Data.OleDb.OleDbParameter("@uploadStatus", uploadStatus)});
            int count = default(int);
            count = conn.ExecuteScalar<int>(selectSql, parameters.ToArray());
            return count;
        }
        
        /// <summary>
        /// Packs two statements into one OleDbTransactionParameter and hands them to
        /// ExecuteNonQuery together: first the parameterized link update, then the template that
        /// sets flag 4 on the same record.
        /// </summary>
        private void UpdateRecordHomeLinks(System.Data.OleDb.OleDbConnection conn, int recordId, string directLink, string htmlLink) {
            ElvaRia.Data.Local.Models.OleDbTransactionParameter trans = new ElvaRia.Data.Local.Models.OleDbTransactionParameter();
            ElvaRia.Data.Local.Models.OleDbTransactionParameter.OleDbTransactionParameterItem transItem = null;
            transItem = new ElvaRia.Data.Local.Models.OleDbTransactionParameter.OleDbTransactionParameterItem();
            transItem.SqlStatement = DirectLibraryOnlineManagerDataSource.UpdateRecordLinks;
            transItem.Parameters.Add(new System.Data.OleDb.OleDbParameter("@directLink", directLink));
            transItem.Parameters.Add(new System.Data.OleDb.OleDbParameter("@htmlLink", htmlLink));
            transItem.Parameters.Add(new System.Data.OleDb.OleDbParameter("@id", recordId));
            trans.Items.Add(transItem);
            int homeStatus = 4;
            transItem = new ElvaRia.Data.Local.Models.OleDbTransactionParameter.OleDbTransactionParameterItem();
            transItem.SqlStatement = string.Format(DirectLibraryOnlineManagerDataSource.UpdateHomeStatus, homeStatus, recordId);
            trans.Items.Add(transItem);
            conn.ExecuteNonQuery(trans);
        }
        
        /// <summary>
        /// Writes both links and sets flag 4 if it is clear. AcceptChanges runs in either case
        /// because the link fields always change.
        /// </summary>
        private void UpdateRecordHomeLinksInCache(int recordId, string directLink, string htmlLink) {
            ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow recordRow = this.dsLib.CV_Videos.FirstOrDefault(c => (c.ID == recordId));
            if ((recordRow == null)) {
                return;
            }
            int homeStatus = 4;
            recordRow.HomeURL = directLink;
            recordRow.HomeEmbeddedLink = htmlLink;
            if ((((recordRow.HomeStatus / homeStatus) 
                        % 2) 
                        == 0)) {
                recordRow.HomeStatus = (recordRow.HomeStatus + homeStatus);
            }
            recordRow.AcceptChanges();
        }
        
        public int GetRecordIdByVideoChapterId(int chapterId) {
            using (ElvaRiaPackageUtil.Database db = new ElvaRiaPackageUtil.Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath }) {
                System.Data.OleDb.OleDbConnection conn = db.DataConnection;
                return this.GetRecordIdByVideoChapterId(conn, chapterId);
            }
        }
        
        /// <summary>
        /// Clears and refills each cached table over one read-only connection, in this order:
        /// categories, series, records, video chapters, resources, audio chapters.
        /// </summary>
        public void LoadAllLibraryVideos() {
            using (ElvaRiaPackageUtil.Database db = new ElvaRiaPackageUtil.Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath }) {
                System.Data.OleDb.OleDbConnection conn = db.DataConnection;
                this.RemoveCategoryTable();
                this.LoadCategoryTable(conn);
                this.RemoveSeriesTableItemsFromCache();
                this.LoadSeriesTableItems(conn);
                this.RemoveRecordTable();
                this.LoadRecordTableItems(conn);
                this.RemoveVideoChapterTableItems();
                this.LoadVideoChapterTableItems(conn);
                this.RemoveResourceTable();
                this.LoadResourceTable(conn);
                this.RemoveAudioChapterTable();
                this.LoadAudioChapterTable(conn);
            }
        }
        
        /// <summary>
        /// Same sequence as above, but records, chapters, resources and audio chapters are loaded
        /// with the homeStatus filter. Categories and series are always loaded in full.
        /// </summary>
        public void LoadAllLibraryVideos(int homeStatus, bool withStatus) {
            using (ElvaRiaPackageUtil.Database db = new ElvaRiaPackageUtil.Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath }) {
                System.Data.OleDb.OleDbConnection conn = db.DataConnection;
                this.RemoveCategoryTable();
                this.LoadCategoryTable(conn);
                this.RemoveSeriesTableItemsFromCache();
                this.LoadSeriesTableItems(conn);
                this.RemoveRecordTable();
                this.LoadRecordTableItems(conn, homeStatus, withStatus);
                this.RemoveVideoChapterTableItems();
                this.LoadVideoChapterTableItems(conn, homeStatus, withStatus);
                this.RemoveResourceTable();
                this.LoadResourceTable(conn, homeStatus, withStatus);
                this.RemoveAudioChapterTable();
                this.LoadAudioChapterTable(conn, homeStatus, withStatus);
            }
        }
        
        public void LoadSeries(int seriesId) {
            using (ElvaRiaPackageUtil.Database db = new ElvaRiaPackageUtil.Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath }) {
                System.Data.OleDb.OleDbConnection conn = db.DataConnection;
                this.RemoveSeriesTableItemFromCache(seriesId);
                this.LoadSeriesTableItem(conn, seriesId);
            }
        }
        
        /// <summary>
        /// Deletes the series row in the database, then from the cache.
        /// </summary>
        public void RemoveSeries(int seriesId) {
            using (ElvaRiaPackageUtil.Database db = new ElvaRiaPackageUtil.Database() { DataSource = this.DatabaseFilePath }) {
                System.Data.OleDb.OleDbConnection conn = db.DataConnection;
                this.RemoveSeriesTableItem(conn, seriesId);
            }
            this.RemoveSeriesTableItemFromCache(seriesId);
        }
        
        /// <summary>
        /// Fill adds the row into CV_Series, so callers remove the cached row first, as LoadSeries
        /// does.
        /// </summary>
        private void LoadSeriesTableItem(System.Data.OleDb.OleDbConnection conn, int seriesId) {
            string sqlState = string.Format("SELECT * FROM CV_Series WHERE ID={0};", seriesId);
            conn.Fill(this.dsLib, this.dsLib.CV_Series.TableName, sqlState);
        }
        
        private void RemoveSeriesTableItem(System.Data.OleDb.OleDbConnection conn, int id) {
            string sqlStatement = null;
            sqlStatement = string.Format("DELETE FROM CV_Series WHERE ID={0};", id);
            conn.ExecuteNonQuery(sqlStatement);
        }
        
        /// <summary>
        /// Delete followed by dsLib.AcceptChanges removes the row from the table instead of leaving
        /// it marked Deleted.
        /// </summary>
        private void RemoveSeriesTableItemFromCache(int id) {
            ElvaRiaPackageUtil.ElvaRiaVideo.CV_SeriesRow seriesRow = this.dsLib.CV_Series.FirstOrDefault(s => (s.ID == id));
            if ((seriesRow != null)) {
                seriesRow.Delete();
                this.dsLib.AcceptChanges();
            }
        }
        
        /// <summary>
        /// Sets or clears the flag on the video records of the category and its cascade, database
        /// first, then cache.
        /// </summary>
        public void UpdateCategoryRecordHomeStatus(int categoryId, int homeStatus, bool set) {
            using (ElvaRiaPackageUtil.Database db = new ElvaRiaPackageUtil.Database() { DataSource = this.DatabaseFilePath }) {
                System.Data.OleDb.OleDbConnection conn = db.DataConnection;
                this.UpdateCategoryRecordHomeStatus(conn, categoryId, homeStatus, set);
            }
            this.UpdateCategoryRecordHomeStatusInCache(categoryId, homeStatus, set);
        }
        
        /// <summary>
        /// Falls back to Background when the record is not cached or when reading its ObjectTypeID
        /// throws.
        /// </summary>
        private ElvaRiaPackageUtil.ClkPackage.ObjectType GetObjectType(int id) {
            ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow recordRow = this.dsLib.CV_Videos.FirstOrDefault(r => (r.ID == id));
            if ((recordRow == null)) {
                return ElvaRiaPackageUtil.ClkPackage.ObjectType.Background;
            }
            try {
                return ((ElvaRiaPackageUtil.ClkPackage.ObjectType)(recordRow.ObjectTypeID));
            }
            catch {
                return ElvaRiaPackageUtil.ClkPackage.ObjectType.Background;
            }
        }
        
        private void UpdateCategoryRecordHomeStatus(System.Data.OleDb.OleDbConnection conn, int categoryId, int homeStatus, bool set) {
            System.Collections.Generic.List<string> sqlList = new System.Collections.Generic.List<string>();
            this.GenerateHomeStatusUpdateQueriesForCategoryRecord(sqlList, categoryId, homeStatus, set);
            conn.ExecuteNonQuery(sqlList);
        }
        
        /// <summary>
        /// Builds one statement per ID from GetCategoryCascadeIdList. Each touches only rows with
        /// ObjectTypeID=1 in that category and uses the same add-if-clear and subtract-if-set
        /// guards.
        /// </summary>
        private void GenerateHomeStatusUpdateQueriesForCategoryRecord(System.Collections.Generic.List<string> sqlList, int categoryId, int homeStatus, bool set) {
            string sqlStatement = null;
            foreach (int id in this.GetCategoryCascadeIdList(categoryId)) {
                if (set) {
                    sqlStatement = string.Format("UPDATE CV_Videos SET HomeStatus=HomeStatus+{0} WHERE ObjectTypeID=1 AND CategoryID={1} AND (HomeStatus\\{0}) MOD 2=0;", homeStatus, id);
                }
                else {
                    sqlStatement = string.Format("UPDATE CV_Videos SET HomeStatus=HomeStatus-{0} WHERE ObjectTypeID=1 AND CategoryID={1} AND (HomeStatus\\{0}) MOD 2=1;", homeStatus, id);
                }
                sqlList.Add(sqlStatement);
            }
        }
        
        /// <summary>
        /// Selects cached rows with ObjectTypeID 1 whose CategoryID is in the cascade list, applies
        /// the same bit rule to each and accepts changes row by row.
        /// </summary>
        private void UpdateCategoryRecordHomeStatusInCache(int categoryId, int homeStatus, bool set) {
            System.Collections.Generic.List<int> idList = this.GetCategoryCascadeIdList(categoryId);
            System.Collections.Generic.IEnumerable<ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow> videoRecords = from r in this.dsLib.CV_Videos
                        where idList.Contains(r.CategoryID)
                        where (r.ObjectTypeID == 1)
                        select r;
            if ((videoRecords == null)) {
                return;
            }
            foreach (ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow record in videoRecords) {
                if (set) {
                    if ((((record.HomeStatus / homeStatus) 
                                % 2) 
                                == 0)) {
                        record.HomeStatus = (record.HomeStatus + homeStatus);
                        record.AcceptChanges();
                    }
                }
                else if ((((record.HomeStatus / homeStatus) 
                            % 2) 
                            == 1)) {
                    record.HomeStatus = (record.HomeStatus - homeStatus);
                    record.AcceptChanges();
                }
            }
        }
        
        /// <summary>
        /// Looks up the chapter's owning record, reloads that record into the cache, then reloads
        /// the chapter itself, all over a read-only connection.
        /// </summary>
        public void LoadVideoChapter(int chapterId) {
            using (ElvaRiaPackageUtil.Database db = new ElvaRiaPackageUtil.Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath }) {
                System.Data.OleDb.OleDbConnection conn = db.DataConnection;
                int recordId = this.GetRecordIdByVideoChapterId(conn, chapterId);
                this.RemoveRecordTableItemFromCache(recordId);
                this.LoadRecordTableItem(conn, recordId);
                this.RemoveVideoChapterTableItem(chapterId);
                this.LoadVideoChapterTableItem(conn, chapterId);
            }
        }
        
        private void RemoveVideoChapterTableItem(int chapterId) {
            ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideoChaptersRow chapterRow = this.dsLib.CV_VideoChapters.FirstOrDefault(c => (c.ID == chapterId));
            if ((chapterRow == null)) {
                return;
            }
            chapterRow.Delete();
            this.dsLib.AcceptChanges();
        }
        
        private void RemoveVideoChapterTableItems() {
            this.dsLib.CV_VideoChapters.Clear();
        }
        
        /// <summary>
        /// Inner joins with CV_Categories and CV_Videos, so only chapters whose video and category
        /// both exist are loaded.
        /// </summary>
        private void LoadVideoChapterTableItems(System.Data.OleDb.OleDbConnection conn) {
            string sqlState = "SELECT c.* FROM CV_Categories a, CV_Videos b, CV_VideoChapters c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID;";
            conn.Fill(this.dsLib, this.dsLib.CV_VideoChapters.TableName, sqlState);
        }
        
        /// <summary>
        /// withStatus true loads chapters of videos that have the flag's bit set; false loads those
        /// with it clear. Videos with a NULL HomeStatus match neither query.
        /// </summary>
        private void LoadVideoChapterTableItems(System.Data.OleDb.OleDbConnection conn, int homeStatus, bool withStatus) {
            string sqlState = null;
            if (withStatus) {
                sqlState = string.Format("SELECT c.* FROM CV_Categories a, CV_Videos b, CV_VideoChapters c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND (b.HomeStatus\\{0}) MOD 2=1;", homeStatus);
            }
            else {
                sqlState = string.Format("SELECT c.* FROM CV_Categories a, CV_Videos b, CV_VideoChapters c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND (b.HomeStatus\\{0}) MOD 2=0;", homeStatus);
            }
            conn.Fill(this.dsLib, this.dsLib.CV_VideoChapters.TableName, sqlState);
        }
        
        /// <summary>
        /// Loads a single chapter through the same join, so a chapter whose video or category is
        /// missing loads nothing.
        /// </summary>
        private void LoadVideoChapterTableItem(System.Data.OleDb.OleDbConnection conn, int chapterId) {
            string sqlState = string.Format("SELECT c.* FROM CV_Categories a, CV_Videos b, CV_VideoChapters c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND c.ID={0};", chapterId);
            conn.Fill(this.dsLib, this.dsLib.CV_VideoChapters.TableName, sqlState);
        }
        
        /// <summary>
        /// Returns the VideoID of the chapter, which is the ID of its owning record.
        /// </summary>
        private int GetRecordIdByVideoChapterId(System.Data.OleDb.OleDbConnection conn, int chapterId) {
            string sqlstate = string.Format("SELECT VideoID FROM CV_VideoChapters WHERE ID={0};", chapterId);
            int recordId = default(int);
            recordId = conn.ExecuteScalar<int>(sqlstate);
            return recordId;
        }
        
        /// <summary>
        /// Drops the record's cached resources and reloads them from the database.
        /// </summary>
        public void LoadResource(int recordId) {
            using (ElvaRiaPackageUtil.Database db = new ElvaRiaPackageUtil.Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath }) {
                System.Data.OleDb.OleDbConnection conn = db.DataConnection;
                this.RemoveResourceTable(recordId);
                this.LoadResourceTable(conn, recordId);
            }
        }
        
        private void RemoveTagMapTable() {
            this.dsLib.CV_TagMaps.Clear();
        }
        
        /// <summary>
        /// Loads tag maps only for videos with ObjectTypeID=1 whose category and tag both exist.
        /// </summary>
        private void LoadTagMapTable(System.Data.OleDb.OleDbConnection conn) {
            string sqlState = "SELECT c.* FROM CV_Categories a, CV_Videos b, CV_TagMaps c, CV_Tags d WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND c.TagID=d.ID AND b.ObjectTypeID=1;";
            conn.Fill(this.dsLib, this.dsLib.CV_TagMaps.TableName, sqlState);
        }
    }
}
