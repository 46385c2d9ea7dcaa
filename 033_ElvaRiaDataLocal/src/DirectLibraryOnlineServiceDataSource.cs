/*
 * Keeps a library database and its in-memory typed DataSet cache (dsLib) in step: most write
 * methods run SQL through a short-lived Database object, then apply the same change to the cached
 * rows so the cache matches without a reload. HomeStatus is treated as a set of flags. A single
 * power-of-two value is set or cleared through divide-then-MOD-2 tests in SQL and the same integer
 * arithmetic in C#, and category-level changes cascade to descendant categories or to their
 * records. Read methods build category trees from cached rows, detach categories whose parent
 * chain loops, and order records by that tree. Other queries filter cached videos by sync, upload
 * and HomeStatus flags or map them to CvVideo objects. Load methods clear a cached table just
 * before filling it again from the database.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.IO;
using System.Data.OleDb;

using ElvaRia.Data.Local.Controllers;
using ElvaRia.Data.Local.Models;

using ElvaRiaPackageUtil;

namespace ElvaRia.Data.Local
{
    /// <summary>
    /// Works on the cache in dsLib and the database at DatabaseFilePath. Most public writes open
    /// their own Database object instead of sharing a connection between calls.
    /// </summary>
    public class DirectLibraryOnlineServiceDataSource : DirectLibraryOnlineDataSourceBase
    {
        /// <summary>
        /// Holds no state of its own; parentProvider goes straight to the base constructor.
        /// </summary>
        public DirectLibraryOnlineServiceDataSource(IServiceProvider parentProvider)
            : base(parentProvider)
        {
        }


        ~DirectLibraryOnlineServiceDataSource()
        {
            // Passing false is the usual dispose-pattern signal that the call comes from the
            // finalizer rather than from user code.
            Dispose(false);
        }

        #region Categories

        /// <summary>
        /// Sets or clears one HomeStatus flag on a category and on all of its descendants.
        /// Descendants are found through the cached CV_Categories table, not through the database,
        /// so the cache must already hold the category tree. Each category is taken once, so a
        /// cycle in the cached ParentID links ends the cascade.
        /// </summary>
        public void UpdateCategoriesHomeStatusCascade(int categoryId, int homeStatus, bool set)
        {
            // The database is changed first and the cache second. If the SQL throws, the cache is
            // left untouched.
            using (Database db = new Database() { DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;
                this.UpdateCategoriesHomeStatusCascade(conn, categoryId, homeStatus, set);
            }

            // The cache walk takes its IDs from the same GetCategoryCascadeIdList call as the SQL,
            // so both sides touch the same categories.
            this.UpdateCategoriesHomeStatusInCacheCascade(categoryId, homeStatus, set);
        }

        public void UpdateNewCategoryHomeStatus()
        {
            // A read-only connection finds the categories whose HomeStatus is NULL. The write
            // connection is opened only when at least one such category exists.
            List<int> newCategoryList = null;

            using (Database db = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath } )
            {
                var conn = db.DataConnection;
                newCategoryList = this.GetNewCategoryList(conn);
                // Returning inside the using block still disposes the read-only Database, so an
                // empty list ends the call with no writes and no cache change.
                if (newCategoryList.Count <= 0)
                    return;
            }

            using (Database db = new Database() { DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;
                foreach (var id in newCategoryList)
                {
                    // FillNullCategoryHomeStatus runs before the flag update because the update's
                    // WHERE test does arithmetic on HomeStatus. In SQL that arithmetic on NULL
                    // yields NULL, so a row still holding NULL would not match.
                    FillNullCategoryHomeStatus(conn, id);
                    //since it's impossible that itself has linked, so we don't have to link the sub-categories
                    this.UpdateCategoryHomeStatus(conn, id, 1, true);
                }
            }

            // The cache is changed only after every database write in the loop above has returned,
            // and in the same ID order.
            foreach (var id in newCategoryList)
            {
                this.FillNullCategoryHomeStatusInCache(id);
                //since it's impossible that itself has linked, so we don't have to link the sub-categories
                this.UpdateCategoryHomeStatusInCache(id, 1, true);
            }

        }

        private void UpdateCategoriesHomeStatusCascade(OleDbConnection conn, int categoryId, int homeStatus, bool set)
        {
            List<string> sqlList = new List<string>();

            // All statements for the cascade are built before any of them runs, and
            // ExecuteNonQuery receives them as one list.
            this.GenerateHomeStatusUpdateQueriesForCategoriesCascade(sqlList, categoryId, homeStatus, set);

            conn.ExecuteNonQuery(sqlList);            
        }

        /// <summary>
        /// Adds the statement for this category before those of its children, so the list is
        /// in parent-first, depth-first order. For example, with 1 → {2, 3} and 2 → {4}, the order
        /// is 1, 2, 4, 3.
        /// </summary>
        private void GenerateHomeStatusUpdateQueriesForCategoriesCascade(List<string> sqlList, int categoryId, int homeStatus, bool set)
        {
            //this cool method generate and cache the sql statement for MULTIPLE-level categories
            foreach (int id in this.GetCategoryCascadeIdList(categoryId))
            {
                // Each category gets its own statement. A category whose flag is already in the
                // wanted state matches no row, and the others still change.
                string sql = this.GenerateHomeStatusUpdateQueryForCategory(id, homeStatus, set);
                sqlList.Add(sql);
            }
              
        }

        /// <summary>
        /// IDs with no cached row are skipped inside UpdateCategoryHomeStatusInCache, so a partial
        /// cache does not stop the walk.
        /// </summary>
        private void UpdateCategoriesHomeStatusInCacheCascade(int categoryId, int homeStatus, bool set)
        {
            //this cool method update in the ADO.NET cache for MULTIPLE-level categories
            foreach (int id in this.GetCategoryCascadeIdList(categoryId))
                this.UpdateCategoryHomeStatusInCache(id, homeStatus, set);
        }

        private List<int> GetNewCategoryList(OleDbConnection conn)
        {
            string sql = null;
            List<int> newCategoryIdList = new List<int>();

            // Categories with a NULL HomeStatus are the ones treated as new. The test must be IS
            // NULL, because = NULL never matches in SQL.
            sql =
            @"SELECT ID FROM CV_Categories WHERE HomeStatus IS NULL;";


            try
            {
                // This method opens the connection itself, and the finally block closes it even
                // when the reader throws.
                conn.Open();
                using (var cmd = new OleDbCommand(sql, conn))
                using (var drd = cmd.ExecuteReader())
                {

                    while (drd.Read())
                    {
                        int id = drd.GetValue<int>("ID");
                        newCategoryIdList.Add(id);
                    }
                }
            }
            finally
            {
                conn.Close();
            }

            return newCategoryIdList;
        }

        private void UpdateCategoryHomeStatus(OleDbConnection conn, int categoryId, int homeStatus, bool set)
        {
            string sql = this.GenerateHomeStatusUpdateQueryForCategory(categoryId, homeStatus, set);
            conn.ExecuteNonQuery(sql);
        }

        /// <summary>
        /// Here \ is integer division. When homeStatus is a single power of two,
        /// HomeStatus\homeStatus MOD 2 reads that bit. Example: HomeStatus 5 with flag 2 gives
        /// 5\2=2, MOD 2=0, so set adds 2 and HomeStatus becomes 7. Setting again gives 7\2=3, MOD
        /// 2=1, so no row matches and the repeat changes nothing. Clearing flag 4 on 7 gives 7\4=1,
        /// so the row matches and drops to 3.
        /// </summary>
        private string GenerateHomeStatusUpdateQueryForCategory(int categoryId, int homeStatus, bool set)
        {
            string sql = null;

            if (set)
            {
                sql =
                    string.Format(
                @"UPDATE CV_Categories SET HomeStatus=HomeStatus+{0} WHERE ID={1} AND (HomeStatus\{0}) MOD 2=0;",
                     homeStatus, categoryId);
            }
            else
            {
                sql =
                    string.Format(
                @"UPDATE CV_Categories SET HomeStatus=HomeStatus-{0} WHERE ID={1} AND (HomeStatus\{0}) MOD 2=1;",
                     homeStatus, categoryId);
            }

            return sql;
        }

        private void UpdateCategoryHomeStatusInCache(int categoryId, int homeStatus, bool set)
        {
            // A category that is not in the cache is skipped without error, even though the
            // database row may have changed.
            var row = dsLib.CV_Categories.FirstOrDefault(c => c.ID == categoryId);
            if (row == null)
                return;

            if (set)
            {
                // C# integer division gives the same bit test as the SQL. A homeStatus of 0 makes
                // this division fail.
                if ((row.HomeStatus / homeStatus) % 2 == 0)
                {
                    row.HomeStatus = row.HomeStatus + homeStatus;
                    // AcceptChanges marks the row unchanged, so this cache edit is not later seen
                    // as a pending change.
                    row.AcceptChanges();
                }
            }
            else
            {
                if ((row.HomeStatus / homeStatus) % 2 == 1)
                {
                    row.HomeStatus = row.HomeStatus - homeStatus;
                    row.AcceptChanges();
                }
            }
        }

        #endregion

        #region Records.Categories

        /// <summary>
        /// Builds a fresh map from category ID to T out of the cached CV_Categories rows, with a
        /// new T under ROOT_CATEGORY_ID as the root, and then links Parent and Children. The order
        /// of steps matters. All rows are read first, because the two relation maps are handed to
        /// CvdbReader.TransformCategoryInfo for each row and every later step reads them. Cycles
        /// are cut before any linking, and children are linked last, starting from the root.
        /// </summary>
        public Dictionary<int, T> GetLibraryCategoryList<T>()
            where T : ElvaRiaPackageUtil.ICvCategory, new()
        {
            var parentChildList = new Dictionary<int, List<int>>();
            var childParentPairList = new Dictionary<int, int>();

            var libraryCategoryHash = new Dictionary<int, T> { };

            T categoryRoot = new T();
            // The root is a new T rather than a database row. Because it is added first, a row
            // whose ID equals ROOT_CATEGORY_ID would make the later Dictionary.Add throw on the
            // repeated key.
            libraryCategoryHash.Add(ROOT_CATEGORY_ID, categoryRoot);

            var lib = this.dsLib;
            // Ordering by title and then ID fixes the order in which rows reach
            // TransformCategoryInfo, so rows with equal titles still arrive in a stable order.
            foreach (var category in lib.CV_Categories.OrderBy((categoryRow) => categoryRow.CategoryTitle).ThenBy((categoryRow) => categoryRow.ID))
            {
                var iCategory = CvdbReader.TransformCategoryInfo<T>(category, parentChildList, childParentPairList);

                // A null result, or an ID of zero or less, is left out of the map. Its links may
                // stay in the relation maps, but both linkers check the map before using an ID.
                if (iCategory != null && iCategory.ID > 0)
                    libraryCategoryHash.Add(iCategory.ID, iCategory);
                
            }

            // This must run before linking, because LinkToParentCategory and LinkToChildCategories
            // recurse along these maps and would not end on a loop.
            this.CircularReferenceModify(parentChildList, childParentPairList);

            // Every entry, including the root, gets its Parent chain filled. Entries already
            // linked during an earlier recursion are passed over by the Parent == null test.
            foreach (var pair in libraryCategoryHash)
            {
                this.LinkToParentCategory(pair.Value, libraryCategoryHash, childParentPairList);
            }

            // Children are filled by one walk from the root, so a category lands in a Children
            // list only if its parent chain reaches the root's ID in parentChildList.
            this.LinkToChildCategories(categoryRoot, libraryCategoryHash, parentChildList);

            return libraryCategoryHash;
        }


        /// <summary>
        /// Finds every child whose parent chain revisits an ID and moves it under the root. It is
        /// removed from its old parent's child list, its parent becomes ROOT_CATEGORY_ID, and it is
        /// added to the root's child list. Detection finishes before any change is made, so all IDs
        /// are judged on the original links. Example: with 5→1, 1→2 and 2→1, the walks from 5, 1
        /// and 2 each revisit an ID, so all three move, including 5, which is not on the loop
        /// itself.
        /// </summary>
        private void CircularReferenceModify(Dictionary<int, List<int>> parentChildList, Dictionary<int, int> childParentPairList)
        {
            List<int> circularReferencedIdList = new List<int>();

            foreach (var childPair in childParentPairList)
            {
                int id = childPair.Key;
                var idList = new List<int> { id };

                if (this.IsCircularReferenced(id, childParentPairList, idList))
                    circularReferencedIdList.Add(id);
            }

            if (circularReferencedIdList.Count() > 0)
            {
                // IDs are joined with ", " and the trailing separator is trimmed off. For example,
                // IDs 5, 1 and 2 end the message with "5, 1, 2".
                string msg = "circular referenced is found in database. category id(s): ";
                foreach (int id in circularReferencedIdList)
                    msg += id.ToString() + ", ";
                msg = msg.Trim(new char[] { ',', ' ' });
                // The last argument is a fixed identifier passed to the logger with this message.
                CvLogger.RecordMessage(null, msg, "{6979D53D-F408-4B6B-B5D6-B78FEBDC7408}");
            }


            //we don't want the categories circular referenced
            foreach (int id in circularReferencedIdList)
            {
                // Indexing needs entries in parentChildList for both the old parent and the root;
                // a missing key throws KeyNotFoundException.
                int parentId = childParentPairList[id];

                if (parentChildList[parentId].Contains(id))
                    parentChildList[parentId].Remove(id);

                childParentPairList[id] = ROOT_CATEGORY_ID;

                if (!parentChildList[ROOT_CATEGORY_ID].Contains(id))
                    parentChildList[ROOT_CATEGORY_ID].Add(id);
            }
        }

        /// <summary>
        /// Follows parent links from id, keeping every ID seen in idList, and returns true as soon
        /// as a parent is already in that list. It returns false when the chain reaches an ID with
        /// no parent entry. Recursion depth equals the chain length, and each step scans idList, so
        /// long chains cost quadratic time.
        /// </summary>
        private bool IsCircularReferenced(int id, Dictionary<int, int> childParentPairList, List<int> idList)
        {
            if (childParentPairList.ContainsKey(id))
            {
                int parentId = childParentPairList[id];

                if (idList.Contains(parentId))
                    return true;

                idList.Add(parentId);

                return IsCircularReferenced(parentId, childParentPairList, idList);
            }

            return false;
        }


        /// <summary>
        /// Sets category.Parent to the parent object from the map, linking the parent's own chain
        /// first when its ID is above zero. It returns the category it was given, so the recursive
        /// call's result is the parent itself. A category keeps its Parent unchanged if Parent is
        /// already set, if it has no recorded parent, or if its parent is not in the map. A parent
        /// ID of zero or less is assigned without recursing, which ends the chain there.
        /// </summary>
        private ICvCategory LinkToParentCategory<T>(T category, Dictionary<int, T> libraryCategoryHash, Dictionary<int, int> childParentPair)
            where T : ICvCategory
        {

            if (category.Parent == null && childParentPair.ContainsKey(category.ID))
            {
                int parentId = childParentPair[category.ID];

                if (libraryCategoryHash.ContainsKey(parentId))
                {
                    var ctg = libraryCategoryHash[parentId];

                    if (parentId > 0)
                        category.Parent = this.LinkToParentCategory<T>(ctg, libraryCategoryHash, childParentPair);
                    else
                        category.Parent = ctg;
                }
            }

            return category;
        }

        /// <summary>
        /// Adds each mapped child to parentCategory.Children, skipping any already present, and
        /// then recurses into that child, so the whole subtree is filled depth-first. Child IDs
        /// missing from the map are passed over. Nothing happens when the parent has no child list
        /// or is not in the map itself. Child order follows the lists in parentChildList.
        /// </summary>
        private void LinkToChildCategories<T>(T parentCategory, Dictionary<int, T> libraryCategoryHash, Dictionary<int, List<int>> parentChildList)
            where T : ICvCategory
        {
            if (parentChildList.ContainsKey(parentCategory.ID))
                if (libraryCategoryHash.ContainsKey(parentCategory.ID))
                    foreach (var id in parentChildList[parentCategory.ID])
                        if (libraryCategoryHash.ContainsKey(id))
                        {
                            var childCategory = libraryCategoryHash[id];

                            if (parentCategory.Children.Contains(childCategory) == false)
                                parentCategory.Children.Add(childCategory);

                            this.LinkToChildCategories<T>(childCategory, libraryCategoryHash, parentChildList);
                        }
        }


        /// <summary>
        /// This function will sort the record hash by the category structure
        /// </summary>
        /// <typeparam name="TCvCategory">The type of category</typeparam>
        /// <typeparam name="TCvdbRecord">The tyep of cvdb record</typeparam>
        /// <param name="recordHash">The record hash. THe keys are the ids of the records</param>
        public List<TCvdbRecord> SortRecordList<TCvCategory, TCvdbRecord>(Dictionary<int, TCvdbRecord> recordHash)
            where TCvCategory : ICvCategory, new()
            where TCvdbRecord : ICvdbRecord
        {
            //empty check

            Dictionary<int, TCvCategory> categoryHash = this.GetLibraryCategoryList<TCvCategory>();

            // GetLibraryCategoryList adds ROOT_CATEGORY_ID before anything else, so with that
            // source this fallback to the unsorted values only acts as a guard.
            if (categoryHash.ContainsKey(ROOT_CATEGORY_ID) == false)
                return recordHash.Values.ToList();

            var rootCategory = categoryHash[ROOT_CATEGORY_ID];

            List<TCvdbRecord> destRecordList = new List<TCvdbRecord>();

            // The recursive walk fills destRecordList in place. Records whose CategoryID is the
            // root itself, or is not reached from the root, do not appear in the result.
            this.SortRecordByCategory(rootCategory, categoryHash, recordHash, destRecordList);

            return destRecordList;
        }

        /// <summary>
        /// For each child of category, ordered by Title and then ID, the child's subtree is handled
        /// first and then the child's own records are appended, also ordered by Title and then ID.
        /// Example: a root with children A and B, where A has child A1, gives the records of A1,
        /// then A, then B. Children are found by scanning every category's Parent link rather than
        /// the Children lists, so each call makes a pass over all categories.
        /// </summary>
        private void SortRecordByCategory<TCvCategory, TCvdbRecord>(TCvCategory category, Dictionary<int, TCvCategory> categoryHash, Dictionary<int, TCvdbRecord> recordHash, List<TCvdbRecord> destRecordList)
            where TCvCategory : ICvCategory
            where TCvdbRecord : ICvdbRecord
        {
            //check the sub-categories

            var subCategories = from childCategory in categoryHash.Values
                                where childCategory.Parent != null && childCategory.Parent.ID == category.ID
                                orderby childCategory.Title, childCategory.ID
                                select childCategory;

            foreach (var childCategory in subCategories)
            {
                this.SortRecordByCategory(childCategory, categoryHash, recordHash, destRecordList);

                var childCategoryId = childCategory.ID;

                var records = from record in recordHash.Values
                              where record.CategoryID == childCategoryId
                              orderby record.Title, record.ID
                              select record;

                foreach (var record in records)
                {
                    // The Contains test, which uses the list's default equality, stops a record
                    // from being added twice.
                    if (destRecordList.Contains(record) == false)
                        destRecordList.Add(record);
                }
            }
        }

        #endregion Records.Categories

        #region Records

        public void UpdateRecordHomeStatus(int recordId, int homeStatus, bool set)
        {
            // This uses the same flag rule as the category methods, applied to a single CV_Videos
            // row: the database first, then the cached row.
            using (Database db = new Database() { DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;
                this.UpdateRecordHomeStatus(conn, recordId, homeStatus, set);
            }

            this.UpdateRecordHomeStatusInCache(recordId, homeStatus, set);
        }

        public void UpdateRecordHomeLinks(int recordId, string directLink, string htmlLink)
        {
            // Stores both links and sets flag 4, which the code names validLinkStatus, on the
            // record, first in the database and then in the cache.
            using (Database db = new Database() { DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;
                this.UpdateRecordHomeLinks(conn, recordId, directLink, htmlLink);
            }

            this.UpdateRecordHomeLinksInCache(recordId, directLink, htmlLink);
        }

        private void UpdateRecordHomeStatus(OleDbConnection conn, int recordId, int homeStatus, bool set)
        {
            string sql = null;

            if (set)
            {
                sql =
                    string.Format(
                @"UPDATE CV_Videos SET HomeStatus=HomeStatus+{0} WHERE ID={1} AND (HomeStatus\{0}) MOD 2=0;",
                     homeStatus, recordId);
            }
            else
            {
                sql =
                    string.Format(
                @"UPDATE CV_Videos SET HomeStatus=HomeStatus-{0} WHERE ID={1} AND (HomeStatus\{0}) MOD 2=1;",
                     homeStatus, recordId);
            }

            conn.ExecuteNonQuery(sql);
        }

        /// <summary>
        /// This mirrors the SQL bit test. A record that is not in the cache is skipped.
        /// </summary>
        private void UpdateRecordHomeStatusInCache(int recordId, int homeStatus, bool set)
        {
            var row = dsLib.CV_Videos.FirstOrDefault(c => c.ID == recordId);
            if (row == null)
                return;

            if (set)
            {
                if ((row.HomeStatus / homeStatus) % 2 == 0)
                {
                    row.HomeStatus = row.HomeStatus + homeStatus;
                    row.AcceptChanges();
                }
            }
            else
            {
                if ((row.HomeStatus / homeStatus) % 2 == 1)
                {
                    row.HomeStatus = row.HomeStatus - homeStatus;
                    row.AcceptChanges();
                }
            }
        }

        private void UpdateRecordHomeLinks(OleDbConnection conn, int recordId, string directLink, string htmlLink)
        {
            // Both statements go into one OleDbTransactionParameter and are handed to
            // ExecuteNonQuery together, with the link update first and the flag update second.
            OleDbTransactionParameter transaction = new OleDbTransactionParameter();
            OleDbTransactionParameter.OleDbTransactionParameterItem item = null;

            item = new OleDbTransactionParameter.OleDbTransactionParameterItem();
            item.SqlStatement =
            @"UPDATE CV_Videos SET HomeURL=@directLink, HomeEmbeddedLink=@htmlLink WHERE ID=@id;";
            // The links are bound as parameters, so their text is never spliced into the SQL. The
            // ID and the flag in the second statement are integers formatted in directly.
            item.Parameters.Add(new OleDbParameter("@directLink", directLink));
            item.Parameters.Add(new OleDbParameter("@htmlLink", htmlLink));
            item.Parameters.Add(new OleDbParameter("@id", recordId));
            transaction.Items.Add(item);

            int validLinkStatus = 4;
            item = new OleDbTransactionParameter.OleDbTransactionParameterItem();
            item.SqlStatement =
                string.Format(
            @"UPDATE CV_Videos SET HomeStatus=HomeStatus+{0} WHERE ID={1} AND (HomeStatus\{0}) MOD 2=0;",
                validLinkStatus, recordId);
            transaction.Items.Add(item);

            conn.ExecuteNonQuery(transaction);
        }

        private void UpdateRecordHomeLinksInCache(int recordId, string directLink, string htmlLink)
        {
            var row = dsLib.CV_Videos.FirstOrDefault(c => c.ID == recordId);
            if (row == null)
                return;

            int validLinkStatus = 4;
            row.HomeURL = directLink;
            row.HomeEmbeddedLink = htmlLink;

            // The flag is added only when it is clear, the same test as in the SQL, so repeated
            // calls leave HomeStatus unchanged. AcceptChanges runs in either case because the link
            // columns changed.
            if ((row.HomeStatus / validLinkStatus) % 2 == 0)
                row.HomeStatus = row.HomeStatus + validLinkStatus;

            row.AcceptChanges();
        }

        #endregion Records

        #region Records.Pending

        public Dictionary<int, CvdbRecord> GetSyncVideoList()
        {
            // Keeps only records marked Synchronized. Every record list method below starts from
            // this method or from GetRecordList, so all of them inherit its type, source and
            // category filters.
            return this.GetRecordList().Where(r => r.Value.Synchronized).ToDictionary(r => r.Key, r => r.Value);
        }

        public Dictionary<int, CvdbRecord> GetSyncUploadedVideoList()
        {
            return this.GetSyncVideoList().Where(r => r.Value.Uploaded).ToDictionary(r => r.Key, r => r.Value);
        }

        public Dictionary<int, CvdbRecord> GetSyncUploadedVideoOnlyList()
        {
            // Unlike GetSyncUploadedVideoList, this drops ScreenAudio records and keeps only
            // ScreenMedia ones.
            return this.GetSyncVideoList().Where(r => r.Value.Uploaded && r.Value.Package_Type == ClkPackage.ObjectType.ScreenMedia).ToDictionary(r => r.Key, r => r.Value);
        }

        public Dictionary<int, CvdbRecord> GetUnsyncUploadedVideoList()
        {
            return this.GetRecordList().Where(r => !r.Value.Synchronized && r.Value.Uploaded).ToDictionary(r => r.Key, r => r.Value);
        }

        public Dictionary<int, CvdbRecord> GetLicensedUnsyncVideoList()
        {
            // Keeps synced, not-uploaded records whose LocationReference is positive and a whole
            // multiple of ID × 9138, computed as a long. GetRecordMainInfo drops IDs of zero or
            // less, so the divisor is never zero. Example: ID 2 with LocationReference 36552
            // passes, since 36552 = 2 × 9138 × 2.
            return this.GetSyncVideoList().Where(r => !r.Value.Uploaded && r.Value.LocationReference > 0 && (r.Value.LocationReference % (r.Value.ID * 9138L)) == 0).ToDictionary(r => r.Key, r => (CvdbRecord)r.Value);
        }

        public Dictionary<int, CvdbRecord> GetUnlicensedUnSyncVideoList()
        {
            // Uses the same multiple test with factor 8379 and also requires CompressError to be
            // false.
            return this.GetSyncVideoList().Where(r => !r.Value.Uploaded && !r.Value.CompressError && r.Value.LocationReference > 0 && (r.Value.LocationReference % (r.Value.ID * 8379L)) == 0).ToDictionary(r => r.Key, r => (CvdbRecord)r.Value);
        }

        public Dictionary<int, int> GetVideoCategoryList(Dictionary<int, CvCategory> categoryList, Dictionary<int, CvdbRecord> recordList)
        {
            // The inner join on CategoryID leaves out records whose category is not in
            // categoryList. ToDictionary throws if two joined pairs share a record ID.
            return recordList.Values
                .Join(
                    categoryList.Values, 
                    (record) => record.CategoryID, 
                    (category) => category.ID, 
                    (record, category) => new { RecordId = record.ID, CategoryId = category.ID })
                .ToDictionary((a) => a.RecordId, (a) => a.CategoryId);
        }

        public Dictionary<int, CvdbRecord> GetCompletedVideoList()
        {
            // A completed video is synced, uploaded and has CacheCreated set.
            return this.GetSyncVideoList().Where(r => r.Value.Uploaded && r.Value.CacheCreated).ToDictionary(r => r.Key, r => r.Value);
        }

        #endregion

        #region Records.Features
        public Dictionary<int, CvdbRecord> GetVideosWithNonNullLicenseKey()
        {
            // Reads the cache directly: ScreenMedia rows with a non-empty LicenseKey whose
            // CategoryID matches a cached category. Unlike GetRecordList, no source URL filter is
            // applied.
            var recordsResult = dsLib.CV_Videos.
                Where(recordRow => 
                    recordRow.ObjectTypeID == (int)ClkPackage.ObjectType.ScreenMedia && 
                    !string.IsNullOrEmpty(recordRow.LicenseKey)).
                Join(dsLib.CV_Categories,
                    recordRow => recordRow.CategoryID, 
                    categoryRow => categoryRow.ID, 
                    (recordRow, categoryRow) => recordRow);

            // GetRecordMainInfo drops repeated and non-positive IDs, so ToDictionary keyed by ID
            // never meets a duplicate key.
            return this.GetRecordMainInfo<CvdbRecord>(recordsResult).ToDictionary(r => r.ID);
        }


        public Dictionary<int, ClkPackage.Chapter> GetChaptersWithSubtitle()
        {
            // Opens a ClkPackage for every synced record through ReadLibraryRecord and collects
            // the chapters flagged SubtitleAvailable, keyed by chapter ID. Each package is
            // disposed before the next one is read. Add throws if two packages report the same
            // chapter ID.
            var recordList = this.GetSyncVideoList();
            var chapterList = new Dictionary<int, ClkPackage.Chapter>();

            foreach (var record in recordList)
            {
                using (var pkg = new ClkPackage())
                {
                    int recordId = record.Key;
                    pkg.ReadLibraryRecord(recordId, this);
                    foreach (var chapter in pkg.Chapters)
                    {
                        if (chapter.SubtitleAvailable)
                        {
                            chapterList.Add(chapter.ID, chapter);
                        }
                    }

                }
            }

            return chapterList;
        }

        #endregion

        #region Records.Tools

        /// <summary>
        /// Creates one TCvdbRecord per row, loads it with CvdbReader.LoadCvDbRecordMainInfo, and
        /// keeps only the first appearance of each positive ID, in row order. This keeps the
        /// callers' ToDictionary by ID free of repeats. Because idList.Contains is linear, the cost
        /// grows quadratically with the number of rows.
        /// </summary>
        private List<TCvdbRecord> GetRecordMainInfo<TCvdbRecord>(IEnumerable<ElvaRiaVideo.CV_VideosRow> recordResult)
            where TCvdbRecord : ICvdbRecord, new()
        {
            var idList = new List<int>();

            List<TCvdbRecord> recordList = new List<TCvdbRecord>();
            foreach (var recordRow in recordResult)
            {
                var record = new TCvdbRecord();
                CvdbReader.LoadCvDbRecordMainInfo(recordRow, record);

                if (record.ID > 0 && idList.Contains(record.ID) == false)
                {
                    recordList.Add(record);
                    idList.Add(record.ID);
                }
            }
            return recordList; 
        }


        private Dictionary<int, CvdbRecord> GetRecordList()
        {
            // Selects cached ScreenMedia and ScreenAudio rows whose SourceURL differs from the
            // fixed value and whose CategoryID matches a cached category. The != comparison is
            // ordinal and case-sensitive.
            var recordResult = dsLib.CV_Videos.Where(videoRow => (videoRow.ObjectTypeID == (int)ClkPackage.ObjectType.ScreenMedia || videoRow.ObjectTypeID == (int)ClkPackage.ObjectType.ScreenAudio) && videoRow.SourceURL != "http://home.vendor.example/").
                Join(dsLib.CV_Categories, videoRow => videoRow.CategoryID, categoryRow => categoryRow.ID, (videoRow, categoryRow) => videoRow);

            return this.GetRecordMainInfo<CvdbRecord>(recordResult).ToDictionary(r => r.ID);
        }

        #endregion Records.Tools

        #region Records.Online

        /// <summary>
        /// Returns true without touching anything when the record's package has all its checksums.
        /// Otherwise a CvdbWriter refreshes the record using the detected media type, and on
        /// success LoadRecordContent reloads that record into the cache. A false from the writer is
        /// returned as it is, and the cache is not reloaded.
        /// </summary>
        public bool TryRefreshRecord(int recordId)
        {
            ClkPackage.ObjectType mediaType;
            if (this.IsRecordInfoMissing(recordId, out mediaType) == false)
                return true;

            using (var writer = new CvdbWriter(this.databaseFilePath) { BinaryDataPath = this.binaryDirPath })
            {
                if (writer.RefreshLibraryRecordDetails(recordId, mediaType) == false)
                    return false;
            }

            this.LoadRecordContent(recordId);
            return true;
        }

        /// <summary>
        /// Reads the record's package and reports missing data in three cases: a ScreenMedia
        /// chapter or ScreenAudio audio has an empty Checksum, the type is neither of these, or any
        /// resource has an empty Checksum. Null Chapters, Audios or Resources collections count as
        /// nothing missing.
        /// </summary>
        private bool IsRecordInfoMissing(int recordId, out ClkPackage.ObjectType mediaType)
        {
            mediaType = ClkPackage.ObjectType.Unknown;

            using (var pkg = new ClkPackage())
            {
                pkg.ReadLibraryRecord(recordId, this);

                // mediaType is set before any return below, so the caller gets the package type
                // even when true comes back early.
                mediaType = pkg.Package_Type;

                #region ScreenMedia
                if (pkg.Package_Type == ClkPackage.ObjectType.ScreenMedia)
                {
                    if (pkg.Chapters != null)
                    {
                        foreach (var chapter in pkg.Chapters)
                        {
                            if (string.IsNullOrEmpty(chapter.Checksum))
                                return true;
                        }
                    }
                }

                #endregion

                #region ScreenAudio
                else if (pkg.Package_Type == ClkPackage.ObjectType.ScreenAudio)
                {
                    if (pkg.Audios != null)
                    {
                        foreach (var audio in pkg.Audios)
                        {
                            if (string.IsNullOrEmpty(audio.Checksum))
                                return true;
                        }
                    }
                }

                #endregion

                else
                    return true;

                #region Resources

                if (pkg.Resources != null)
                {
                    foreach (var resource in pkg.Resources)
                    {
                        if (string.IsNullOrEmpty(resource.Checksum))
                            return true;
                    }
                }

                #endregion
            }

            return false;
        }

        public int GetRecordIdByVideoChapterId(int chapterId)
        {
            // Runs the same query as GetRecordIdByChapterId; both go through the private overload.
            using (Database db = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;

                return this.GetRecordIdByVideoChapterId(conn, chapterId);
            }
        }

        public List<int> GetVideoIdsWithInvalidChapterChecksum()
        {
            using (Database db = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;
                // Returns the IDs of videos that have at least one chapter whose Checksum equals
                // the fixed value passed here. Each ID appears once because the query groups by
                // VideoID.
                return this.GetRecordIdsByVideoChapterChecksum(conn, "D41D8CD98F00B204E9800998ECF8427E");
            }
        }

        public void UpdateResourceChecksum(int resourceId, string checksum)
        {
            // Writes the checksum to the database, then to the cached CV_Resources row if one
            // exists.
            using (Database db = new Database() { DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;
                this.UpdateResourceChecksum(conn, resourceId, checksum);
            }

            this.UpdateResourceChecksumInCache(resourceId, checksum);
        }

        private void UpdateResourceChecksum(OleDbConnection conn, int resourceId, string checksum)
        {
            OleDbTransactionParameter transaction = new OleDbTransactionParameter();
            var item = new OleDbTransactionParameter.OleDbTransactionParameterItem();
            item.SqlStatement =
            @"UPDATE CV_Resources SET Checksum=@checksum WHERE ID=@id;";
            // A null checksum is stored as an empty string in the database.
            item.Parameters.Add(new OleDbParameter("@checksum", checksum ?? string.Empty));
            item.Parameters.Add(new OleDbParameter("@id", resourceId));
            transaction.Items.Add(item);

            conn.ExecuteNonQuery(transaction);
        }

        private void UpdateResourceChecksumInCache(int resourceId, string checksum)
        {
            var row = dsLib.CV_Resources.FirstOrDefault(r => r.ID == resourceId);
            if (row == null)
                return;

            row.Checksum = checksum;
            row.AcceptChanges();
        }

        #endregion

        #region Records.Online.Sync

        public List<CvVideo> GetOnlineSyncedVideos()
        {
            // Keeps videos with both flag 1 and flag 4 set in HomeStatus and a non-blank HomeURL,
            // then maps them to CvVideo objects with their chapters. Bitwise & gives the same
            // answer as the divide-and-MOD tests elsewhere because both values are single bits.
            // Example: HomeStatus 5 passes, 4 fails on bit 1, and 1 fails on bit 4.
            var records = this.GetVideoRecords();
            if (records == null) return null;

            var selectedRecords = records.Where(r =>
                (r.HomeStatus & 1) > 0 && (r.HomeStatus & 4) > 0 && !string.IsNullOrWhiteSpace(r.HomeURL));

            return this.MapToVideoObjects(selectedRecords);
        }

        private IEnumerable<ElvaRiaVideo.CV_VideosRow> GetVideoRecords()
        {
            // The join with cached categories drops records in unknown categories. Only
            // ScreenMedia is kept, and unlike GetRecordList the source URL test here ignores case.
            return dsLib.CV_Videos.
                Join(
                    dsLib.CV_Categories,
                    video => video.CategoryID,
                    category => category.ID,
                    (video, category) => video).
                Where(v => v.ObjectTypeID == (int)ClkPackage.ObjectType.ScreenMedia && !string.Equals(v.SourceURL, "http://home.vendor.example/", StringComparison.OrdinalIgnoreCase));
        }

        private IEnumerable<ElvaRiaVideo.CV_VideoChaptersRow> GetChapterRecords(long videoId)
        {
            // A lazy query over cached chapters. It yields an empty sequence, not null, when a
            // video has no chapters.
            return dsLib.CV_VideoChapters.
                Where(c => c.VideoID == videoId);
        }


        /// <summary>
        /// Copies each cached row into a new CvVideo and attaches its cached chapters. Chapters is
        /// always a new list, and it stays empty when the video has no cached chapters.
        /// </summary>
        private List<CvVideo> MapToVideoObjects(IEnumerable<ElvaRiaVideo.CV_VideosRow> records)
        {
            if (records == null) 
                return null;

            var list = new List<CvVideo>();

            foreach (var r in records)
            {
                // IsBroadcastDateTimeNull is checked first because a typed DataSet throws when a
                // DBNull column is read through its property.
                var video = new CvVideo
                {
                    Id = r.ID,
                    CategoryId = r.CategoryID,
                    Title = r.VideoTitle,
                    CoverImage = r.CoverImageFile,
                    Duration = r.Duration,
                    ProductionYear = r.ProdYear,
                    Producer = r.Producer,
                    ItemCode = r.ItemCode,
                    Distributor = r.Distributor,
                    Description = r.Description,
                    GradeLevel = r.GradeLevel,
                    LocationRef = r.LocationRef,
                    LiceseKey = r.LicenseKey,
                    Protected = r._Protected,
                    ProtectedKey = r.ProtectedKey,
                    ShowScreenrightNotice = r.Attributes,
                    ObjectType = (CvObjectType)r.ObjectTypeID,
                    Publisher = r.Publisher,
                    Source = r.Source,
                    IntendedAudience = r.IntendedAudienceValue,
                    Permission = r.PermissionValue,
                    SourceUrl = r.SourceURL,
                    BroadcastDateTime = r.IsBroadcastDateTimeNull()
                        ? null
                        : r.BroadcastDateTime,
                    CopyrightNotice = r.CopyrightNotice,
                    Exportable = r.Exportable,
                    GlobalId = r.GlobalID,
                    HomeUrl = r.HomeURL,
                    HomeEmbeddedUrl = r.HomeEmbeddedLink,
                    HomeId = r.HomeID,
                    HomeStatus = r.HomeStatus,
                    SeriesId = r.SeriesID
                };

                var chapterRecords = this.GetChapterRecords(r.ID);
                if (chapterRecords != null)
                {
                    video.Chapters = new List<CvChapter>();

                    foreach (var c in chapterRecords)
                    {
                        // Any non-zero SubtitleAvailable sets the boolean to true, but a
                        // SubtitleFile is built only for values above zero.
                        var chapter = new CvChapter
                              {
                                  Id = c.ID,
                                  VideoId = c.VideoID,
                                  Sequence = c.ChapterNumber,
                                  Duration = c.ChapterTime,
                                  Title = c.ChapterTitle,
                                  Extension = c.FileExtension,
                                  FileSize = c.FileSize,
                                  FileStatus = c.FileStatus,
                                  Permission = c.PermissionValue,
                                  SubtitleAvailable = Convert.ToBoolean(c.SubtitleAvailable),
                                  Checksum = c.Checksum,
                                  Path = this.GetVideoChapterPath(c.ID, c.FileExtension),
                                  SubtitleFile = c.SubtitleAvailable > 0 ? this.GetSubtitleInfo(c.ID) : null
                              };

                        video.Chapters.Add(chapter);
                    }
                }

                list.Add(video);
            }

            return list;
        }

        /// <summary>
        /// Builds BinaryDirPath, then Files\, then the chapter ID followed by the extension. For
        /// example, chapter 12 with ".mp4" gives …\Files\12.mp4. An ID of zero or less, or a blank
        /// extension, gives null.
        /// </summary>
        private string GetVideoChapterPath(long chapterId, string extension)
        {
            if (chapterId <= 0 || string.IsNullOrWhiteSpace(extension))
                return null;

            return Path.Combine(this.BinaryDirPath, "Files\\", string.Format("{0}{1}", chapterId, extension));
        }

        private CvSubtitle GetSubtitleInfo(long chapterId)
        {
            // The path is built from the chapter ID alone, for example …\Subtitles\12.srt for
            // chapter 12. Whether the file exists is not checked.
            return new CvSubtitle { Extension = ".srt", Path = Path.Combine(this.BinaryDirPath, "Subtitles\\", string.Format("{0}{1}", chapterId, ".srt")) };
        }


        #endregion

        #region Controller.Online (Videos)

        public void LoadAllLibraryVideos()
        {
            // Clears and refills every cached table in this order: categories, series, records,
            // video chapters, resources, audio chapters, tags and tag maps. Each table is cleared
            // just before it is filled, so rows do not pile up across calls.
            using (Database db = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;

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

                this.RemoveTagTable();
                this.LoadTagTable(conn);

                this.RemoveTagMapTable();
                this.LoadTagMapTable(conn);
            }
        }

        public void LoadAllLibraryVideos(int homeStatus, bool withStatus)
        {
            // Runs the same reload, but the record, video chapter, resource and audio chapter
            // loads also receive homeStatus and withStatus. The video chapter query below keeps
            // chapters of videos whose bit is set when withStatus is true, and clear when it is
            // false. Categories, series, tags and tag maps load with the same calls as in the
            // first overload.
            using (Database db = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;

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

                this.RemoveTagTable();
                this.LoadTagTable(conn);

                this.RemoveTagMapTable();
                this.LoadTagMapTable(conn);
            }
        }

        #endregion

        #region Controller.Online(Series)

        public void LoadSeriesContent()
        {
            // Replaces all cached series rows with a fresh read from the database.
            using (Database db = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;
                this.RemoveSeriesTableItemsFromCache();
                this.LoadSeriesTableItems(conn);
            }
        }

        public void LoadSeries(int seriesId)
        {
            // Reloads one series. The cached row is removed and CV_Series is then filled with that
            // ID's database row, so a series deleted in the database simply disappears from the
            // cache.
            using (Database db = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;
                this.RemoveSeriesTableItemFromCache(seriesId);
                this.LoadSeriesTableItem(conn, seriesId);
            }
        }

        public void RemoveSeries(int seriesId)
        {
            // Deletes in the database first and in the cache second.
            using (Database db = new Database() { DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;
                this.RemoveSeriesTableItem(conn, seriesId);
            }

            this.RemoveSeriesTableItemFromCache(seriesId);
        }

        private void LoadSeriesTableItem(OleDbConnection conn, int seriesId)
        {
            ElvaRiaVideo lib = this.dsLib;
            // seriesId is an int, so formatting it into the SQL can only insert digits and a sign.
            string sqlStatement =
                string.Format(
            @"SELECT * FROM CV_Series WHERE ID={0};",
                seriesId);

            conn.Fill(lib, this.dsLib.CV_Series.TableName, sqlStatement);
        }

        private void RemoveSeriesTableItem(OleDbConnection conn, int id)
        {
            string sqlStatement = null;
            
            sqlStatement =
                string.Format(
            @"DELETE FROM CV_Series WHERE ID={0};",
            id);

            conn.ExecuteNonQuery(sqlStatement);
        }

        private void RemoveSeriesTableItemFromCache(int id)
        {
            // Delete marks the row and AcceptChanges removes it. AcceptChanges here runs on the
            // whole DataSet, so pending changes in every other cached table are committed as well.
            var row = this.dsLib.CV_Series.FirstOrDefault(s => s.ID == id);
            if (row != null)
            {
                row.Delete();
                this.dsLib.AcceptChanges();
            }
        }

        #endregion

        #region Controller.Online(Record.Category Cascade)

        public void UpdateCategoryRecordHomeStatus(int categoryId, int homeStatus, bool set)
        {
            // Sets or clears the flag on every record in the category and its cascade of
            // descendant categories, in the database and then in the cache. Records of other
            // object types are left alone.
            using (Database db = new Database() { DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;
                this.UpdateCategoryRecordHomeStatus(conn, categoryId, homeStatus, set);
            }

            this.UpdateCategoryRecordHomeStatusInCache(categoryId, homeStatus, set);
        }

        private ClkPackage.ObjectType GetObjectType(int id)
        {
            // Returns Unknown when the record is not cached or when reading its type throws;
            // otherwise it returns ObjectTypeID cast to the enum.
            var row = this.dsLib.CV_Videos.FirstOrDefault(r => r.ID == id);
            if (row == null) return ClkPackage.ObjectType.Unknown;

            try
            {
                return (ClkPackage.ObjectType)row.ObjectTypeID;
            }
            catch
            {
                return ClkPackage.ObjectType.Unknown;
            }
        }

        private void UpdateCategoryRecordHomeStatus(OleDbConnection conn, int categoryId, int homeStatus, bool set)
        {
            List<string> sqlList = new List<string>();

            this.GenerateHomeStatusUpdateQueriesForCategoryRecord(sqlList, categoryId, homeStatus, set);

            conn.ExecuteNonQuery(sqlList);
        }

        /// <summary>
        /// Builds one UPDATE per category ID from GetCategoryCascadeIdList, each covering every
        /// record with ObjectTypeID 1 in that category. Records already in the wanted state fail
        /// the MOD test, so running the list twice changes nothing the second time.
        /// </summary>
        private void GenerateHomeStatusUpdateQueriesForCategoryRecord(List<string> sqlList, int categoryId, int homeStatus, bool set)
        {
            string sql = null;
            //this cool method generate and cache the sql statement for MULTIPLE-level categories

            foreach (int id in this.GetCategoryCascadeIdList(categoryId))
            {
                if (set)
                {
                    sql =
                        string.Format(
                    @"UPDATE CV_Videos SET HomeStatus=HomeStatus+{0} WHERE ObjectTypeID=1 AND CategoryID={1} AND (HomeStatus\{0}) MOD 2=0;",
                         homeStatus, id);
                }
                else
                {
                    sql =
                        string.Format(
                    @"UPDATE CV_Videos SET HomeStatus=HomeStatus-{0} WHERE ObjectTypeID=1 AND CategoryID={1} AND (HomeStatus\{0}) MOD 2=1;",
                         homeStatus, id);
                }

                sqlList.Add(sql);
            }

        }

        /// <summary>
        /// Cache twin of the record cascade. It uses the same bit test and covers the
        /// cached descendants.
        /// </summary>
        private void UpdateCategoryRecordHomeStatusInCache(int categoryId, int homeStatus, bool set)
        {
            //this cool method update in the ADO.NET cache for MULTIPLE-level categories

            var idList = this.GetCategoryCascadeIdList(categoryId);
            // The cascade list is read once and searched for each record. The filter runs lazily
            // inside the loop below, and changing HomeStatus does not affect which rows it yields.
            var records = dsLib.CV_Videos.Where(r => idList.Contains(r.CategoryID)).Where(r => r.ObjectTypeID == (int)ClkPackage.ObjectType.ScreenMedia);
            if (records == null) return;

            foreach (var record in records)
            {

                if (set)
                {
                    if ((record.HomeStatus / homeStatus) % 2 == 0)
                    {
                        record.HomeStatus = record.HomeStatus + homeStatus;
                        record.AcceptChanges();
                    }
                }
                else
                {
                    if ((record.HomeStatus / homeStatus) % 2 == 1)
                    {
                        record.HomeStatus = record.HomeStatus - homeStatus;
                        record.AcceptChanges();
                    }
                }
            }
        }


        #endregion

        #region Controller.Online (VideoChapters)

        public void LoadVideoChapter(int chapterId)
        {
            using (Database db = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;

                // Looks up the chapter's VideoID in the database. That record and then the chapter
                // are dropped from the cache and reloaded, both over the same read-only
                // connection.
                int recordId = this.GetRecordIdByVideoChapterId(conn, chapterId);

                //drop the record and the chapter from the cache and load them again

                this.RemoveRecordTableItemFromCache(recordId);
                this.LoadRecordTableItem(conn, recordId);


                this.RemoveVideoChapterTableItem(chapterId);
                // The reload joins categories and videos, so a chapter whose video or category is
                // missing in the database is removed from the cache and not loaded again.
                this.LoadVideoChapterTableItem(conn, chapterId);
            }
        }

        public int GetRecordIdByChapterId(int chapterId)
        {
            using (Database db = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;
                return this.GetRecordIdByVideoChapterId(conn, chapterId);
            }
        }

        private void RemoveVideoChapterTableItem(int chapterId)
        {
            // A chapter that is not in the cache is ignored. Otherwise Delete and a DataSet-wide
            // AcceptChanges remove the row and also commit pending changes in all cached tables.
            var row = dsLib.CV_VideoChapters.FirstOrDefault(c => c.ID == chapterId);
            if (row == null)
                return;

            row.Delete();
            dsLib.AcceptChanges();
        }

        private void RemoveVideoChapterTableItems()
        {
            // Clear empties only this table; the AcceptChanges that follows applies to the whole
            // DataSet.
            dsLib.CV_VideoChapters.Clear();
            dsLib.AcceptChanges();
        }

        private void LoadVideoChapterTableItems(OleDbConnection conn)
        {
            ElvaRiaVideo lib = this.dsLib;
            // The implicit joins on a and b load only chapters whose video exists and whose
            // video's category exists.
            string sqlStatement =
            @"SELECT c.* FROM CV_Categories a, CV_Videos b, CV_VideoChapters c 
                WHERE a.ID=b.CategoryID AND b.ID=c.VideoID;";

            conn.Fill(lib, this.dsLib.CV_VideoChapters.TableName, sqlStatement);
        }

        private void LoadVideoChapterTableItems(OleDbConnection conn, int homeStatus, bool withStatus)
        {
            ElvaRiaVideo lib = this.dsLib;
            string sqlStatement = null;

            // Example: with homeStatus 4 and a video HomeStatus of 6, 6\4=1 and MOD 2=1, so only
            // the withStatus=true form loads that video's chapters.
            if (withStatus)
            {
                sqlStatement =
                    string.Format(
                @"SELECT c.* FROM CV_Categories a, CV_Videos b, CV_VideoChapters c 
                WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND (b.HomeStatus\{0}) MOD 2=1;",
                homeStatus);
            }
            else
            {
                sqlStatement =
                    string.Format(
                @"SELECT c.* FROM CV_Categories a, CV_Videos b, CV_VideoChapters c 
                WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND (b.HomeStatus\{0}) MOD 2=0;",
                homeStatus);
            }

            conn.Fill(lib, this.dsLib.CV_VideoChapters.TableName, sqlStatement);
        }

        private void LoadVideoChapterTableItem(OleDbConnection conn, int chapterId)
        {
            ElvaRiaVideo lib = this.dsLib;
            string sqlStatement =
                string.Format(
            @"SELECT c.* FROM CV_Categories a, CV_Videos b, CV_VideoChapters c 
                WHERE a.ID=b.CategoryID AND b.ID=c.VideoID 
                AND c.ID={0};",
                chapterId);

            conn.Fill(lib, this.dsLib.CV_VideoChapters.TableName, sqlStatement);
        }

        private int GetRecordIdByVideoChapterId(OleDbConnection conn, int chapterId)
        {
            // Shared by both public chapter-to-record lookups and by LoadVideoChapter.
            string sql =
                string.Format(
            @"SELECT VideoID FROM CV_VideoChapters WHERE ID={0};",
                chapterId);

            return conn.ExecuteScalar<int>(sql);
        }


        /// <summary>
        /// Quotes in the checksum are doubled, so the value stays inside the string literal. The
        /// grouped rows are read into a dataset of their own, so the cached chapter table keeps its
        /// full chapter data.
        /// </summary>
        private List<int> GetRecordIdsByVideoChapterChecksum(OleDbConnection conn, string chapterChecksum)
        {
            string sql =
                string.Format(
            @"SELECT VideoID FROM CV_VideoChapters WHERE Checksum='{0}' GROUP BY VideoID;",
                (chapterChecksum ?? string.Empty).Replace("'", "''"));

            // The query returns only VideoID, so constraints are turned off to let rows missing
            // the other columns load into this separate dataset.
            var found = new ElvaRiaVideo { EnforceConstraints = false };
            conn.Fill(found, found.CV_VideoChapters.TableName, sql);
            
            // Each grouped row gives one VideoID, so the list has no repeats.
            return found.CV_VideoChapters.Select<ElvaRiaVideo.CV_VideoChaptersRow, int>(c => c.VideoID).ToList();
        }

        #endregion

        #region Controller.Online (Resources)

        public void LoadResources()
        {
            // Replaces all cached resources with a fresh read from the database.
            using (Database db = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;
                this.RemoveResourceTable();
                this.LoadResourceTable(conn);
            }
        }

        public void LoadResource(int recordId)
        {
            using (Database db = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;
                this.RemoveResourceTable(recordId);
                this.LoadResourceTable(conn, recordId);
            }
        }

        #endregion

        #region Controller.Online(Tags)

        public void LoadTagContent()
        {
            using (Database db = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;
                this.RemoveTagTable();
                this.LoadTagTable(conn);
            }
        }

        public void LoadAllTagMapContent()
        {
            // Unlike the tag map load in LoadAllLibraryVideos, this reads every CV_TagMaps row
            // without joining to videos, categories or tags.
            using (Database db = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var conn = db.DataConnection;
                this.RemoveTagMapTable();
                this.LoadAllTagMapTable(conn);
            }
        }

        #endregion

        #region Controller.Online(TagMaps)

        private void RemoveTagMapTable()
        {
            // The AcceptChanges after Clear applies to the whole DataSet, as with the other table
            // clears.
            dsLib.CV_TagMaps.Clear();
            dsLib.AcceptChanges();
        }

        private void LoadTagMapTable(OleDbConnection conn)
        {
            ElvaRiaVideo lib = this.dsLib;
            // Keeps only tag maps whose video has ObjectTypeID 1 and belongs to an existing
            // category, and whose tag exists.
            string sqlStatement =
            @"SELECT c.* FROM CV_Categories a, CV_Videos b, CV_TagMaps c, CV_Tags d
                WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND c.TagID=d.ID AND b.ObjectTypeID=1;";

            conn.Fill(lib, this.dsLib.CV_TagMaps.TableName, sqlStatement);
        }

        private void LoadAllTagMapTable(OleDbConnection conn)
        {
            ElvaRiaVideo lib = this.dsLib;
            string sqlStatement =
            @"SELECT c.* FROM CV_TagMaps c";

            conn.Fill(lib, this.dsLib.CV_TagMaps.TableName, sqlStatement);
        }


        #endregion
    }
}
