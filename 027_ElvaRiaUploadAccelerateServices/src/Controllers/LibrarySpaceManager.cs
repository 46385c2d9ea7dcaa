using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Data;
using System;
using System.ComponentModel.Design;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using System.Linq;

namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
    /// <summary>
    /// Space control manager implementation for repository cache and database.
    /// </summary>
    /// <remarks>
    /// Features:
    /// Interfaces supportted:
    /// disposable
    /// service provider
    /// space manager
    /// </remarks>
    internal class LibrarySpaceManager : IDisposable, IServiceProvider, ISpaceManager
    {
        /// <value>
        /// Regular expression for searching cache file.
        /// </value>
        const string SEARCH_PATTERN = @"^CV_(?<checksum>[\w\-]{32})_(?<type>[\w]+)_(?<resolution>[\d]+).cache$";

        /// <value>
        /// Regular expression for searching cache file for wmv format.
        /// </value>
        const string SEARCH_PATTERN_WMV = @"^CV_(?<checksum>[\w\-]{32}).cache$";

        #region private member variables

        /// <value>
        /// Value indicates if the manager instance is disposed one. <see cref="Dispose(Boolean)"/> for release service sources.
        /// </value>
        private bool disposed;

        /// <value>
        /// Service container service this manangement instance. <seealso cref="GetService(Type)"/> for getting service objects.
        /// </value>
        private ServiceContainer services;

        /// <value>
        /// Access token for freeing up space.
        /// </value>
        private int freeUpAccessToken;

        #endregion

        #region public properties

        /// <value>
        /// Gets or sets the allowed minimum space (bytes) to be kept in local cache repository.
        /// </value>
        public long MinimumSpaceInLocalCacheRepository { get; set; }

        /// <value>
        /// Gets or sets data database file path.
        /// </value>
        public string DatabaseFilePath { get; set; }

        /// <value>
        /// Gets or sets local cache directory path.
        /// </value>
        public string LocalCacheDirPath { get; set; }

        #endregion

        #region ctor and dispose

        /// <summary>
        /// Destroys space manager instance.
        /// </summary>
        /// <seealso cref="Dispose(bool)"/>
        public void Dispose()
        {
            Dispose(true);
            System.GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Diposes instance internal resources. 
        /// </summary>
        /// <param name="disposing"><c>True</c> explicit dispose call, otherwise <c>false</c>.</param>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    // release all services
                    // service container implements IDisposable interface
                    // which has already handle dispose issues then nothing needed in side the manager dispose implmentation
                    this.services.Dispose();
                }
                catch
                {
                    // prevent throwing the exceptions
                }

                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Methods

        /// <summary>
        /// Gets service object through this manager.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            return null;
        }

        #endregion

        #region ISpaceManager Methods

        /// <summary>
        /// Determines whether local cache repository has enough space left.
        /// </summary>
        bool ISpaceManager.IsEnoughSpace()
        {
            bool isEnoughSpace = true;

            // target free space
            long freeSpace = 0;

            string freeUpPath = null; // a target directory checking space left

            // Free space is measured at LocalCacheDirPath itself, while FreeUpSpace scans the
            // directory that FilePathFinder derives from it.
            freeSpace = this.MinimumSpaceInLocalCacheRepository;
            freeUpPath = this.LocalCacheDirPath;

            // check on free space
            isEnoughSpace = this.IsEnoughSpaceInRepository(freeUpPath, freeSpace);
            if (!isEnoughSpace)
            {
                return false;
            }
            
            return true;
        }

        /// <summary>
        /// Frees up space.
        /// </summary>
        void ISpaceManager.FreeUpSpace()
        {
            // try to free up space
            bool acquired = ThreadSafeAccessor.AcquireAccess(ref this.freeUpAccessToken, 0);
            // A concurrent call returns at once without waiting or freeing anything.
            if (!acquired)
            {
                return; // io thread is running
            }

            try
            {
                string cacheDirPath = FilePathFinder.GetCachedFileDirPath(this.LocalCacheDirPath);
                string databaseFilePath = this.DatabaseFilePath;

                // The unreferenced sweep runs first. If it stops early for lack of checksums, the
                // referenced cleanup below still runs.
                this.FreeUpLocalCacheNotReferencedFiles(databaseFilePath, cacheDirPath);

                this.FreeUpLocalCacheReferencedFiles();
            }
            finally
            {
                // Released in finally, so an exception from either step reaches the caller without
                // leaving the token held.
                ThreadSafeAccessor.ReturnAccess(ref this.freeUpAccessToken);
            }
        }

        #endregion

        #region private helpers

        /// <summary>
        /// Initializes <see cref="LibrarySpaceManager"/> with service provider passed in.
        /// </summary>
        /// <param name="parentProvider">Parent service provider.</param>
        public LibrarySpaceManager(IServiceProvider parentProvider)
        {
            // service initialization
            this.services = new ServiceContainer(parentProvider);

        }

        /// <summary>
        /// Destruct <see cref="LibrarySpaceManager"/> instance. 
        /// This is indispensible since the component or any of its parents
        /// cannot find nor release the objects if the instance does not hold
        /// proper object handles.
        /// </summary>
        ~LibrarySpaceManager()
        {
            Dispose(false);
        }

        /// <summary>
        /// Determines whether the space left in specified repository is enough or not.
        /// </summary>
        /// <param name="repositoryPath">The repository path.</param>
        /// <param name="minimumSpace">Allowed minimum space.</param>
        /// <returns>If the space in target repository is enough, return <c>true</c> otherwise return <c>false</c></returns>
        private bool IsEnoughSpaceInRepository(string repositoryPath, long minimumSpace)
        {
            long freeSpace = DiskUtil.GetFreeSpace(repositoryPath);
            // Strictly greater: free space equal to the minimum, e.g. 1000 bytes free against a
            // 1000-byte minimum, counts as not enough.
            if (freeSpace > minimumSpace)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Frees up local cache not referenced files.
        /// </summary>
        /// <param name="databaseFilePath">The database file path.</param>
        /// <param name="localCacheDirPath">The local cache directory path.</param>
        private void FreeUpLocalCacheNotReferencedFiles(string databaseFilePath, string localCacheDirPath) 
        {
            List<string> checksums = null;
            ActionExtension.TryToDo(
                () => checksums = this.GetLibraryChapterChecksums(databaseFilePath)
            );
            // Stopping is required here. With no known checksum, every cache file matching a
            // pattern would be treated as unreferenced and deleted.
            if ((null ==checksums) || checksums.Count <= 0)
            {
                ILogWriter logWriter = this.GetService<ILogWriter>();
                logWriter.WriteError(null, "Unable to get chapter checksums local cache repository free up process stops.", "{6A9B880F-6647-4117-9124-C421F40353E0}");
                return;
            }

            // get all regular expressions
            Regex regex = new Regex(LibrarySpaceManager.SEARCH_PATTERN);
            Regex regexWmv = new Regex(LibrarySpaceManager.SEARCH_PATTERN_WMV);
            // "*.cache" is only a coarse file system filter. The regexes decide which files are
            // considered, and files matching neither pattern are kept.
            string searchPattern = string.Format("*{0}", ".cache");

            // delete cache files which are not referenced by database 
            DirectoryInfo cachedDir = new DirectoryInfo(localCacheDirPath);
            foreach (FileInfo fileInfo in cachedDir.GetFiles(searchPattern))
            {
                // match checksum in cache file name
                bool deleted = false;

                string fileName = fileInfo.Name;
                if (!deleted)
                {
                    Match match = regex.Match(fileName);
                    if (match.Success)
                    {
                        // The database checksums are upper-cased when read and Contains compares
                        // case-sensitively, so the name part must be upper-cased too.
                        string tmpChecksum = match.Groups["checksum"].Value.ToUpper(); // force upper case
                        if (checksums.Contains(tmpChecksum))
                        {
                            continue; // cache file should be kept, since it contains valid check sum
                        }

                        deleted = true; // tag file not referenced, so delete it.
                    }
                }

                // Tried only when the typed pattern did not match the name.
                if (!deleted)
                {
                    Match match = regexWmv.Match(fileName);
                    if (match.Success)
                    {
                        string tmpChecksum = match.Groups["checksum"].Value.ToUpper(); // force upper case
                        if (checksums.Contains(tmpChecksum))
                        {
                            continue; // cache file should be kept, since it contains valid check sum
                        }

                        deleted = true; // tag file not referenced, so delete it.
                    }
                }

                if (deleted)
                {
                    try
                    {
                        // A failed delete is logged and the loop moves on to the next file.
                        fileInfo.Delete();
                    }
                    catch (Exception ex) // prevent exception happens
                    {
                        ILogWriter logWriter = this.GetService<ILogWriter>();
                        logWriter.WriteError(ex, string.Format("Error occurred while deleting not referenced cache file. {0}", fileInfo.FullName), "{8E026C02-2907-4BC0-98BF-2D9BC74E6D95}");
                    }
                }
            }
        }

        /// <summary>
        /// Frees up local cache files which are referenced.
        /// Note: The files are referenced but not used. In order to free up space, we need to remove them.
        /// </summary>
        private void FreeUpLocalCacheReferencedFiles()
        {
            // get chapters
            var libraryInfoMgr = this.GetService<ILibraryInfoManager>();
            var cacheDataMgr = this.GetService<ICacheDataManager>();

            // Checksums here come from the library info manager, not from the database read used
            // by the sweep above.
            var checksums = libraryInfoMgr.GetChapters().Select(p => p.Value) // get values only, the key is not required
                .Where(c => c.Checksum != null && c.Checksum.Value != Guid.Empty) // checksum cannot be empty
                .Select(c => c.Checksum.Value) // filter out the expected field
                .Distinct() // distinct works on id; because id can be normalized to be upper-case string, no extra codes are required
                .Select<Guid, string>(c => c.ToUpper()) // force upper case
                .ToList();
            // Runs for every referenced chapter on each call, whether or not space is actually
            // short.
            foreach (string checksum in checksums)
            {
                // Parsing back into a Guid accepts the upper-case text.
                Guid guid = new Guid(checksum);
                cacheDataMgr.CleanCacheData(guid);
            }
        }

        internal static void ReadChecksums(System.Data.IDataReader reader, List<string> checksums)
        {
            while (reader.Read())
            {
                var checksum = reader.GetGuidValue(0);
                // A null result is skipped rather than added.
                if (checksum != null)
                {
                    // Stored upper-case so that names from the regex match, upper-cased
                    // the same way, compare equal.
                    checksums.Add(checksum.Value.ToUpper());
                }
            }
        }

        /// <summary>
        /// Gets the library chapter checksums base on version libraries.xml file path.
        /// </summary>
        /// <param name="databaseFilePath">Database file path.</param>
        private List<string> GetLibraryChapterChecksums(string databaseFilePath)
        {
            List<string> checksums = new List<string>();
            // Opened read-only because this method only reads.
            using (var database = new ElvaRiaPackageUtil.Database() { IsReadOnly = true, DataSource = databaseFilePath })
            {
                // The joins keep only checksums of chapters whose video belongs to an existing
                // category. Null and empty checksums are excluded in the query itself.
                string sqlCmd = "SELECT DISTINCT c.Checksum FROM CV_Categories a, CV_Videos b, CV_VideoChapters c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND c.Checksum IS NOT NULL AND c.Checksum<>'';";
                try
                {
                    // Opened inside try, so the finally always attempts Close, even when Open
                    // fails.
                    database.DataConnection.Open();
                    using (var command = new System.Data.OleDb.OleDbCommand(sqlCmd, database.DataConnection))
                    using (var reader = command.ExecuteReader())
                        ReadChecksums(reader, checksums);
                }
                finally
                {
                    try
                    {
                        // Close errors are swallowed so they cannot replace the read result or an
                        // exception already in flight.
                        database.DataConnection.Close();
                    }
                    catch
                    {
                        // prevent throwing the exceptions
                    }
                }
            }
  

            // Empty when no chapter has a checksum. The caller then stops without deleting
            // anything.
            return checksums;
        }
        #endregion
    }
}
