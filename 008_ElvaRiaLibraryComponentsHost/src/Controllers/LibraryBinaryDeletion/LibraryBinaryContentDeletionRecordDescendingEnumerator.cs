/*
 * Supplies batches of video IDs that have a chapter marked as needing binary deletion but not yet
 * deleted, highest ID first. Each call first pops queued IDs from the enumeration manager. Until
 * that manager hands out an enumerate-all token, those queued IDs are the whole answer. After the
 * token is seen, every later call on this instance also queries the library database and merges
 * both lists.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Linq;
using ElvaRia.Library.Components.Host.Controllers.LibraryRecordEnumerator;
using ElvaRia.Upload.Components;
using ElvaRiaPackageUtil;
namespace ElvaRia.Library.Components.Host.Controllers.LibraryBinaryDeletion
{
    class LibraryBinaryContentDeletionRecordDescendingEnumerator:LibraryRecordDescendingEnumerator
    {
        /// <summary>
        /// Set once the enumerate-all token is popped and never cleared, so every later call keeps
        /// querying the database.
        /// </summary>
        bool enumerateAllRecords;
        public LibraryBinaryContentDeletionRecordDescendingEnumerator(IServiceProvider parentProvider)
            :base(parentProvider)
        {
            this.enumerateAllRecords = false;
        }

        protected override List<int> GetLibraryRecords(string databaseFilePath, int skippingIdUpper, int skippingIdLower, int maxRecordNumber)
        {
            var result = new List<int>();
            var enumerateManager = this.GetService<IEnumerationManager>();
            // The token is only popped while the flag is unset, so this instance consumes it at
            // most once.
            if (!enumerateAllRecords)
            {
                var token = enumerateManager.PopEnumerateAllToken();
                if (token == true)
                {
                    enumerateAllRecords = true;
                }
            }
            var subResult = enumerateManager.Pop(maxRecordNumber);
            if (!enumerateAllRecords)
            {
                // Without the token, an empty or null pop returns null rather than an empty list.
                if (subResult != null && subResult.Count > 0)
                {
                    return subResult;
                }
                else
                {
                    return null;
                }
            }
            if (subResult == null)
            {
                subResult = new List<int>();
            }
            // Queued IDs use up part of the batch: with a maximum of 100 and 30 queued, the query
            // asks for TOP 70.
            maxRecordNumber -= subResult.Count;
            string sql = null;
            // The skip window applies only when both bounds are positive. With upper 500 and lower
            // 400, IDs from 400 to 500 inclusive are excluded.
            if (skippingIdUpper > 0 && skippingIdLower > 0)
            {
                // Integer-dividing FileStatus by a flag value and taking MOD 2 reads the bit that
                // value marks. The query requires the delete-required bit set and the deleted bit
                // clear on some chapter.
                sql = string.Format(
                    "SELECT DISTINCT TOP {0} b.ID " +
                    "FROM CV_Categories a, CV_Videos b, CV_VideoChapters c " +
                    "WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND b.ObjectTypeID=1 " +
                    "AND (b.ID>{1} OR b.ID<{2}) " +
                    "AND (c.FileStatus \\ {3}) MOD 2=1 AND (c.FileStatus \\ {4}) MOD 2=0 " +
                    "ORDER BY b.ID DESC;",
                    maxRecordNumber,
                    skippingIdUpper,
                    skippingIdLower,
                    (int)LibraryFileStatus.BinaryDeleteRequired,
                    (int)LibraryFileStatus.BinaryDeleted
                    );
            }
            else
            {
                sql = string.Format(
                   "SELECT DISTINCT TOP {0} b.ID " +
                    "FROM CV_Categories a, CV_Videos b, CV_VideoChapters c " +
                    "WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND b.ObjectTypeID=1 " +
                    "AND (c.FileStatus \\ {1}) MOD 2=1 AND (c.FileStatus \\ {2}) MOD 2=0 " +
                    "ORDER BY b.ID DESC;",
                    maxRecordNumber,
                    (int)LibraryFileStatus.BinaryDeleteRequired,
                    (int)LibraryFileStatus.BinaryDeleted);
            }
            using (var database = new ElvaRiaPackageUtil.Database())
            {
                database.IsReadOnly = true;
                database.DataSource = databaseFilePath;
                var connection = database.DataConnection;
                try
                {
                    connection.Open();
                    using (var command = new OleDbCommand(sql, connection))
                    {
                        using (var reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                var id = reader.GetValue<int>(0);
                                // IDs of zero or below are dropped.
                                if (id > 0)
                                {
                                    result.Add(id);
                                }
                            }
                        }
                    }
                }
                finally
                {
                    // Closes the connection even when the query throws.
                    if (connection != null)
                    {
                        connection.Close();
                    }
                }
            }
            // Queued IDs are placed ahead of the database IDs, and Distinct drops any ID found in
            // both. With nothing queued, the database list is returned as is, possibly empty.
            if (subResult.Count > 0)
            {
                subResult.AddRange(result);
                result = subResult.Distinct().ToList();
            }
            return result;


        }
    }
}
