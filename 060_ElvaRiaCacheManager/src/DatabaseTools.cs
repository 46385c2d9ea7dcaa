/*
 * Counts video chapters and their files for a cache. It runs aggregate or row queries against the
 * chapter, video and category tables through one wrapped database connection that the object keeps
 * for its lifetime. Every query joins chapters to videos and categories, drops videos whose
 * SourceURL equals a fixed URL or whose ObjectTypeID is not 1, and splits the rest by one bit of
 * HomeStatus. Scalar counts come straight from ExecuteScalar. The cached and missing counts fill a
 * DataSet and pass its table to static helpers that check each row's file on disk. Dispose
 * releases the connection, and the finalizer releases it otherwise.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Data;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Cache.Manager
{
    /// <summary>
    /// Retrieving Database Record
    /// </summary>
    internal class DatabaseTools : IDisposable
    {
        #region  Variable Declarations 

        /// <summary>
        /// Substituted as {0} and {1} into every query; CV_Categories is written into the SQL text
        /// directly.
        /// </summary>
        private static readonly string CHAPTER_TABLE_NAME = "CV_VideoChapters";

        private static readonly string VIDEO_TABLE_NAME = "CV_Videos";

        /// <summary>
        /// Created once by the public constructor and shared by every query method; only Dispose
        /// releases it.
        /// </summary>
        private ElvaRiaPackageUtil.Database hdlDbConn = null;

        /// <summary>
        /// Set by the first Dispose call, so later calls skip disposing the connection again.
        /// </summary>
        private bool blDisposed = false;

        /// <summary>
        /// Reports whether Dispose or the finalizer has already run.
        /// </summary>
        public bool Disposed
        {
            get
            {
                return blDisposed;
            }
        }

        #endregion


        /// <summary>
        /// Chained by the public constructor through this(); it does no work.
        /// </summary>
        private DatabaseTools()
        {
           
        }

        #region  Creator and destructor 

        /// <summary>
        /// The path is passed unchanged to the Database wrapper, which owns the connection from
        /// here on.
        /// </summary>
        public DatabaseTools(string lpStrDbFilePath)
            : this()
        {
            hdlDbConn = new ElvaRiaPackageUtil.Database(lpStrDbFilePath);
        }

        /// <summary>
        /// Runs only if Dispose was never called, because Dispose suppresses finalization.
        /// </summary>
        ~DatabaseTools()
        {
            Dispose(false);
        }

        #endregion

        #region  Database Access Functions 

        /// <summary>
        /// Get the number of file need to cache
        /// </summary>
        /// <returns>The number of file need to cache.</returns>
        public int GetNumberOfUndecidedFiles()
        {
            // Starts at 0, so no result, an unparseable result or a caught failure all report zero
            // undecided files instead of an error.
            int intResult = 0;

            object objExecResult = null;

            string strSqlCommand = null;

            try
            {
                // Counts chapters with an empty or NULL Checksum. The inner join through cate.ID
                // drops videos whose category row is missing. (HomeStatus \ 16) MOD 2 reads the
                // bit of value 16: HomeStatus 40 gives 40\16 = 2 and 2 MOD 2 = 0, so the video is
                // kept; 48 gives 3 MOD 2 = 1, so it is dropped. A NULL HomeStatus is kept through
                // the explicit IS NULL test.
                strSqlCommand = "SELECT COUNT(chap.ID) FROM {0} chap, {1} vid, CV_Categories cate " +
                                "WHERE (chap.Checksum = '' OR chap.Checksum IS NULL) " +
                                  "AND chap.VideoID = vid.ID " +
                                  "AND vid.CategoryID = cate.ID " +
                                  "AND vid.SourceURL <> '{2}' " +
                                  "AND vid.ObjectTypeID = 1 " +
                                  "AND ((vid.HomeStatus \\ {3}) MOD 2 = 0 " +
                                  "OR vid.HomeStatus IS NULL)" +
                                  ";";

                strSqlCommand = string.Format(strSqlCommand, CHAPTER_TABLE_NAME, VIDEO_TABLE_NAME, @"http://home.example/", 16);

                objExecResult = hdlDbConn.ExecuteScalar(strSqlCommand);

                if (objExecResult != null)
                {
                    // TryParse sets intResult to 0 on failure; the assignment repeats that.
                    if (int.TryParse(objExecResult.ToString(), out intResult) == false)
                    {
                        intResult = 0;
                    }
                }
            }
            catch (System.Threading.ThreadAbortException eThreadAbort)
            {
                // A thread abort goes back to the caller without being logged, unlike other
                // failures.
                throw eThreadAbort;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{D854B78F-9A14-4d80-BBC6-6F9D2D2EF386}");

                intResult = 0;
            }

            return intResult;
        }

        /// <summary>
        /// Get the number of decided files
        /// </summary>
        /// <returns>The number of decided files.</returns>
        public int GetNumberOfDecidedFiles()
        {
            // The result is -1 when the query returns nothing or a non-integer, while a thrown
            // error is logged and rethrown, so callers must handle both.
            int intNumOfFilesExists = -1;

            object objExecResult = null;

            string strSqlCommand = null;

            try
            {
                // Counts distinct non-empty checksums, so chapters that share a checksum count
                // once. Rows with a NULL HomeStatus are included, as in the undecided count.
                strSqlCommand = "SELECT COUNT(*) " +
                                  "FROM (SELECT DISTINCT chap.Checksum " +
                                          "FROM {0} chap, {1} vid, CV_Categories cate " +
                                          "WHERE chap.Checksum <> '' " +
                                            "AND chap.Checksum IS NOT NULL " +
                                            "AND chap.VideoID = vid.ID " +
                                            "AND vid.CategoryID = cate.ID " +
                                            "AND vid.SourceURL <> '{2}' " +
                                            "AND vid.ObjectTypeID = 1 " +
                                            "AND ((vid.HomeStatus \\ {3}) MOD 2 = 0 " +
                                                "OR vid.HomeStatus IS NULL)" +
                                  ");";

                strSqlCommand = string.Format(strSqlCommand, CHAPTER_TABLE_NAME, VIDEO_TABLE_NAME, @"http://home.example/", 16);

                objExecResult = hdlDbConn.ExecuteScalar(strSqlCommand);

                if (objExecResult == null)
                {
                    return -1;
                }

                if (int.TryParse(objExecResult.ToString(), out intNumOfFilesExists))
                {
                    return intNumOfFilesExists;
                }
                else
                {
                    return -1;
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{E5507118-5DB9-484b-844C-48644546A4FF}");

                // Rethrown after logging, so the caller receives the failure instead of a
                // sentinel.
                throw ex;
            }
        }


        /// <summary>
        /// Get the number of uncacheable files
        /// </summary>
        /// <returns>The number of uncacheable files.</returns>
        public int GetNumberOfUncacheableFiles()
        {
            // Uses the same -1 and rethrow rules as GetNumberOfDecidedFiles.
            int intNumOfFilesExists = -1;

            object objExecResult = null;

            string strSqlCommand = null;

            try
            {
                // Takes the opposite bit test: HomeStatus 16 gives 16\16 = 1, MOD 2 = 1, so it is
                // counted. A NULL HomeStatus yields NULL, which never equals 1, so those videos
                // are left out.
                strSqlCommand = "SELECT COUNT(*) " +
                                  "FROM (SELECT DISTINCT chap.Checksum " +
                                          "FROM {0} chap, {1} vid, CV_Categories cate " +
                                          "WHERE chap.Checksum <> '' " +
                                            "AND chap.Checksum IS NOT NULL " +
                                            "AND chap.VideoID = vid.ID " +
                                            "AND vid.CategoryID = cate.ID " +
                                            "AND vid.SourceURL <> '{2}' " +
                                            "AND vid.ObjectTypeID = 1 " +
                                            "AND (vid.HomeStatus \\ {3}) MOD 2 = 1" +
                                  ");";

                strSqlCommand = string.Format(strSqlCommand, CHAPTER_TABLE_NAME, VIDEO_TABLE_NAME, @"http://home.example/", 16);

                objExecResult = hdlDbConn.ExecuteScalar(strSqlCommand);

                if (objExecResult == null)
                {
                    return -1;
                }

                if (int.TryParse(objExecResult.ToString(), out intNumOfFilesExists))
                {
                    return intNumOfFilesExists;
                }
                else
                {
                    return -1;
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{B580607B-95E9-44fc-8D87-01601E06CFA0}");

                throw ex;
            }
        }

        /// <summary>
        /// Get the number of cached files
        /// </summary>
        /// <param name="lpStrBiCacheDataDirPath">The path of the cache directory.</param>
        /// <returns>The number of cached files.</returns>
        public int GetNumberOfCachedFiles(string lpStrBiCacheDataDirPath)
        {
            // Returns 0 both when no file is found and when the query or a cast fails, because
            // failures are logged and swallowed.
            int intResult = 0;

            string strSqlCommand = null;

            DataSet dsCacheItems = null;

            string strFileName = null;

            try
            {
                // Leaves exactly one trailing separator, so "C:\cache\\" and "C:\cache" both
                // become "C:\cache\". CountCachedFiles appends file names straight onto this
                // prefix.
                lpStrBiCacheDataDirPath = lpStrBiCacheDataDirPath.TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;

                // Unlike GetNumberOfDecidedFiles, this query has no IS NULL branch, so videos with
                // a NULL HomeStatus are not checked here.
                strSqlCommand = "SELECT DISTINCT chap.Checksum AS Checksum " +
                                  "FROM {0} chap, {1} vid, CV_Categories cate " +
                                  "WHERE chap.Checksum <> '' " +
                                    "AND chap.Checksum IS NOT NULL " +
                                    "AND chap.VideoID = vid.ID " +
                                    "AND vid.CategoryID = cate.ID " +
                                    "AND vid.SourceURL <> '{2}' " +
                                    "AND vid.ObjectTypeID = 1 " +
                                    "AND (vid.HomeStatus \\ {3}) MOD 2 = 0" +
                                  ";";

                strSqlCommand = string.Format(strSqlCommand, CHAPTER_TABLE_NAME, VIDEO_TABLE_NAME, @"http://home.example/", 16);

                dsCacheItems = new DataSet();

                // The filled table is named after CHAPTER_TABLE_NAME whatever the query selects,
                // and the Contains check guards against no table being created.
                hdlDbConn.Fill(ref dsCacheItems, CHAPTER_TABLE_NAME, strSqlCommand);

                if (dsCacheItems.Tables.Contains(CHAPTER_TABLE_NAME))
                {
                    intResult = CountCachedFiles(dsCacheItems.Tables[CHAPTER_TABLE_NAME], lpStrBiCacheDataDirPath);
                }

                return intResult;
            }
            catch (System.Threading.ThreadAbortException eThreadAbort)
            {
                throw eThreadAbort;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{5160BF6E-6F9F-499d-AC10-A79C858514A4}");

                return 0;
            }
            finally
            {
                // Runs on every path, including the early returns, so the DataSet is always
                // released.
                if (dsCacheItems != null)
                {
                    dsCacheItems.Dispose();
                }
            }
        }

        /// <summary>
        /// Counts the rows whose CV_&lt;Checksum&gt;.cache file is in the cache directory.
        /// </summary>
        internal static int CountCachedFiles(DataTable table, string lpStrBiCacheDataDirPath)
        {
            // Checks every row independently. Each row whose file exists adds one, so the result
            // ranges from 0 to the row count.
            int intResult = 0;

            string strFileName = null;

            foreach (DataRow dr in table.Rows)
            {
                strFileName = null;

                try
                {
                    // A NULL checksum builds no path and is not counted.
                    if (!(dr["Checksum"] is DBNull))
                    {
                        // The directory must already end in a separator: prefix "D:\cache\" and
                        // checksum "A1" give "D:\cache\CV_A1.cache".
                        strFileName = string.Format("{0}CV_{1}.cache", lpStrBiCacheDataDirPath, dr["Checksum"].ToString());

                        if (File.Exists(strFileName))
                        {
                            intResult++;
                        }
                    }
                }
                catch (System.Threading.ThreadAbortException eThreadAbort)
                {
                    throw eThreadAbort;
                }
                catch (Exception ex)
                {
                    // A failing row is logged and skipped, and the loop goes on with the remaining
                    // rows.
                    LoggerManager<CvLogger>.RecordMessage(ex, null, "{3D76BF88-F0B9-47a3-9254-DF151F92C4DF}");
                }
            }

            return intResult;
        }

        /// <summary>
        /// Get the number of missing chapter files
        /// </summary>
        /// <param name="lpStrBiChapterDataDirPath">The path of the chapter directory.</param>
        /// <returns>The number of missing chapter files.</returns>
        public int GetNumberOfMissingChapters(string lpStrBiChapterDataDirPath)
        {
            // Returns 0 when every file is present, when the table is missing, or after a logged
            // failure.
            int intResult = 0;

            string strSqlCommand = null;

            DataSet dsFiles = null;

            string strFileName = null;

            try
            {
                lpStrBiChapterDataDirPath = lpStrBiChapterDataDirPath.TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;

                // Selects every chapter column regardless of Checksum, because
                // CountMissingChapters needs ID and FileExtension. It uses the same bit test as
                // GetNumberOfCachedFiles, so NULL HomeStatus is excluded.
                strSqlCommand = "SELECT chap.* " +
                                  "FROM {0} chap, {1} vid, CV_Categories cate " +
                                  "WHERE chap.VideoID = vid.ID " +
                                    "AND vid.CategoryID = cate.ID " +
                                    "AND vid.SourceURL <> '{2}' " +
                                    "AND vid.ObjectTypeID = 1 " +
                                    "AND (vid.HomeStatus \\ {3}) MOD 2 = 0" +
                                  ";";

                strSqlCommand = string.Format(strSqlCommand, CHAPTER_TABLE_NAME, VIDEO_TABLE_NAME, @"http://home.example/", 16);

                dsFiles = new DataSet();

                // The table is named after CHAPTER_TABLE_NAME, which is the name the Contains
                // check looks up.
                hdlDbConn.Fill(ref dsFiles, CHAPTER_TABLE_NAME, strSqlCommand);

                if (dsFiles.Tables.Contains(CHAPTER_TABLE_NAME))
                {
                    intResult = CountMissingChapters(dsFiles.Tables[CHAPTER_TABLE_NAME], lpStrBiChapterDataDirPath);
                }

                return intResult;
            }
            catch (System.Threading.ThreadAbortException eThreadAbort)
            {
                throw eThreadAbort;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{5160BF6E-6F9F-499d-AC10-A79C858514A4}");

                return 0;
            }
            finally
            {
                if (dsFiles != null)
                {
                    dsFiles.Dispose();
                }
            }
        }

        /// <summary>
        /// Counts the chapter rows whose &lt;ID&gt;&lt;FileExtension&gt; file is not in the chapter directory.
        /// </summary>
        internal static int CountMissingChapters(DataTable table, string lpStrBiChapterDataDirPath)
        {
            // Counts rows whose expected file is absent, so the result grows with the number of
            // missing files.
            int intResult = 0;

            string strFileName = null;

            foreach (DataRow dr in table.Rows)
            {
                strFileName = null;

                try
                {
                    // Rows lacking an ID or FileExtension cannot name a file and are not counted
                    // as missing.
                    if (!(dr["ID"] is DBNull) && !(dr["FileExtension"] is DBNull))
                    {
                        // No dot is inserted: ID 42 with FileExtension ".wmv" gives prefix +
                        // "42.wmv", so the stored extension must carry its own dot.
                        strFileName = string.Format("{0}{1}{2}", lpStrBiChapterDataDirPath, dr["ID"].ToString(), dr["FileExtension"].ToString());

                        if (!File.Exists(strFileName))
                        {
                            intResult++;
                        }
                    }
                }
                catch (System.Threading.ThreadAbortException eThreadAbort)
                {
                    throw eThreadAbort;
                }
                catch (Exception ex)
                {
                    // The row is logged and skipped, and counting continues.
                    LoggerManager<CvLogger>.RecordMessage(ex, null, "{EC3527B8-30DC-422c-8FB0-B47B74837350}");
                }
            }

            return intResult;
        }

        /// <summary>
        /// Get the number of total wireless video links
        /// </summary>
        /// <returns>the number of wireless video links</returns>
        public int GetWirelessVideoLinkCount()
        {
            // Stays -1 if ExecuteScalar returns null, so -1 covers no result, an unparseable
            // result and a logged failure alike.
            int intNumOfFilesExists = -1;

            object objExecResult = null;

            string strSqlCommand = null;

            try
            {
                // COUNT(HomeURL) skips NULL HomeURL values. (HomeStatus \ 32) MOD 2 = 1 reads the
                // bit of value 32: HomeStatus 40 gives 40\32 = 1, so it is counted, and 16 gives
                // 0, so it is not.
                strSqlCommand = @"SELECT COUNT(HomeURL) FROM {0} 
                        WHERE ObjectTypeID = {1}
						AND (HomeStatus \ {2}) MOD 2 = 1
						AND SourceURL <> '{3}'; ";

                // Unlike the chapter queries, ObjectTypeID is substituted as {1} instead of being
                // written into the SQL.
                strSqlCommand = string.Format(strSqlCommand, VIDEO_TABLE_NAME, 1, 32, @"http://home.example/");

                objExecResult = hdlDbConn.ExecuteScalar(strSqlCommand);

                if (objExecResult != null)
                {
                    if (int.TryParse(objExecResult.ToString(), out intNumOfFilesExists) == false)
                    {
                        intNumOfFilesExists = -1;
                    }
                }

                return intNumOfFilesExists;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{711D6FEC-997F-44ef-A918-40F4C2CC9A42}");

                return -1;
            }
        }
        #endregion


        #region  Resource Deallocate 

        public void Dispose()
        {
            // Releases the connection now, and SuppressFinalize then stops the finalizer from
            // repeating the work.
            Dispose(true);

            GC.SuppressFinalize(this);
        }

        protected void Dispose(bool blDisposing)
        {
            // The blDisposing flag is not consulted, so the connection is disposed on both the
            // explicit and the finalizer path.
            if (blDisposed == false && hdlDbConn != null)
            {
                hdlDbConn.Dispose();
            }

            // Set even when hdlDbConn was null, so Disposed reads true after any call.
            blDisposed = true;
        }

        #endregion
    }
}
