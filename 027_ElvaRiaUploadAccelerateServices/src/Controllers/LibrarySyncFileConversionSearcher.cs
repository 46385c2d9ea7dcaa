namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel.Design;
    using System.IO;
    using System.Linq;
    using ElvaRia.Data.Local;
    using ElvaRia.Data.Local.Controllers;
    using ElvaRia.Upload.Accelerate.DataContracts;
    using ElvaRia.Upload.Accelerate.Extensions;
    using ElvaRia.Upload.Components;
    using ElvaRia.Upload.Components.Conversion;
    using ElvaRia.Upload.Components.Data;
    using ElvaRia.Upload.Components.Controller.Database;
    using ElvaRiaPackageUtil;
    /// <summary>
    /// Scan file sources (database, cache folders)
    /// and create sync reports.
    /// </summary>
    internal class LibrarySyncFileConversionSearcher : IDisposable, IServiceProvider, IFileSearcher
    {
        private bool disposed;
        private ServiceContainer services;
        #region properties
        public string BinaryDirPath { get; set; }
        public string DatabaseFilePath { get; set; }
        public string LocalCacheDirPath { get; set; }
        public List<DataLocations> Locations { get; set; }
        #endregion
        #region constructors & destructor

        public LibrarySyncFileConversionSearcher(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        ~LibrarySyncFileConversionSearcher()
        {
            this.Dispose(false);
        }
        #endregion

        #region dispose pattern
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    this.services.Dispose();
                }
                catch
                {
                }
                this.disposed = true;
            }
        }
        #endregion

        #region IServiceProvider Members
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        #endregion

        #region IFileSearcher Members
        IEnumerable<RepositoryFileInfo> IFileSearcher.GetFiles(FileSearchPara para)
        {
            string databaseFilePath = this.DatabaseFilePath;
            string binaryDirPath = this.BinaryDirPath;
            string localCacheDirPath = this.LocalCacheDirPath;

            IEnumerable<RepositoryFileInfo> files = this.GetFilesFromLocal(para,
                databaseFilePath, binaryDirPath, localCacheDirPath);
            return files;
        }

        Stream IFileSearcher.GetDataStream(System.Guid checksum)
        {
            string binaryDirPath = this.BinaryDirPath;
            System.IO.Stream stream = this.GetDecryptedChapterFileStream(checksum, binaryDirPath);
            return stream;
        }
        #endregion

        #region private methods

        /// <summary>
        /// Gets decrypted chapter file stream.
        /// </summary>
        /// <param name="checksum">Chapter checksum.</param>
        /// <param name="binaryDirPath">Binary files folder.</param>
        /// <returns>Stream of chapter file.</returns>
        private Stream GetDecryptedChapterFileStream(Guid checksum, string binaryDirPath)
        {
            ILibraryInfoManager manager = this.GetService<ILibraryInfoManager>();
            var chapters = manager.GetChapters();
            var libraryChapters = from p in chapters
                                  where p.Value.Checksum.HasValue && p.Value.Checksum.Value == checksum
                                  select p.Value;
            foreach (var chapter in libraryChapters)
            {
                System.IO.FileInfo file = chapter.GetFileInfo(this.BinaryDirPath);
                if (file.Exists && file.Length > 0)
                {
                    return new ElvaRiaPackageUtil.CvReader.CvDecryptedFileStream(file.FullName);
                }
            }

            return null;
        }

        /// <summary>
        /// Gets library files from local sources.
        /// </summary>
        /// <param name="para">Search parameters.</param>
        /// <param name="databaseFilePath">Database file path.</param>
        /// <param name="binaryDirPath">Binary files folder path.</param>
        /// <param name="localCacheDirPath">Local cache folder path.</param>
        /// <returns>Repository files.</returns>
        private IEnumerable<RepositoryFileInfo> GetFilesFromLocal(FileSearchPara para,
            string databaseFilePath, string binaryDirPath, string localCacheDirPath)
        {
            FileSearchProgress progressInfo = para.ProgressInfo;
            // initialize search process.
            progressInfo.SearchState = FileSearchStates.Prepare;
            // caution: clear process result.
            progressInfo.Activity = null;
            progressInfo.LastResult = null;
            progressInfo.SearchState = FileSearchStates.Search;

            List<int> recordIds = this.GetRecordIds();
            // initialize data source.
            Action initializeDataSource = null;
            using (var datasource = new DirectLibraryOnlineServiceDataSource(this)
            {
                BinaryDirPath = binaryDirPath,
                DatabaseFilePath = databaseFilePath,
                LocalCacheDirPath = localCacheDirPath
            })
            {
                // load all video record.
                initializeDataSource = () =>
                {
                    datasource.LoadAllLibraryVideos();
                };
                ActionExtension.TryToDo(initializeDataSource);

                foreach (var recordId in recordIds)
                {
                    IEnumerable<RepositoryFileInfo> data = this.GetFilesFromRecord(recordId, datasource, progressInfo);
                    foreach (var item in data)
                    {
                        yield return item;
                    }
                }
            }

            progressInfo.SearchState = FileSearchStates.EndSearch;
        }

        private IEnumerable<RepositoryFileInfo> GetFilesFromRecord(int recordId,
            ICvdbReader datasource, FileSearchProgress progressInfo)
        {
            // read record.
            using (var package = new ClkPackage())
            {
                package.ReadLibraryRecord(recordId, datasource);
                progressInfo.Activity = string.Format("Checking {0} online status...", package.Title);
                // find files
                if (package.Chapters != null && package.Chapters.Count > 0)
                {
                    var locations = new List<DataLocations>();
                    var syncLocations = this.GetSyncLocations(package);
                    locations.AddRange(syncLocations);
                    var cacheLocation = this.GetCacheLocation(package);
                    locations.Add(cacheLocation);

                    foreach (var location in locations)
                    {
                        this.InitializeLocationReport(package, location);
                    }

                    foreach (var chapter in package.Chapters)
                    {
                        var files = this.GetFilesFromChapter(chapter, locations, cacheLocation, progressInfo);
                        foreach (var file in files)
                        {
                            yield return file;
                        }
                    }
                }
            }
        }

        private IEnumerable<RepositoryFileInfo> GetFilesFromChapter(ClkPackage.Chapter chapter,
            List<DataLocations> locations, DataLocations cacheLocation, FileSearchProgress progressInfo)
        {
            Guid checksum = this.GetChapterChecksum(chapter);
            // validate file
            if (checksum == default(Guid) || !File.Exists(chapter.Path))
            {
                yield break;
            }

            // run only once. ensure values is unique.
            foreach (var location in locations.Distinct())
            {
                RepositoryFileInfo file = null;
                // check if convert.
                bool isConverted = this.IsChapterConverted(chapter, location);
                // save report.
                if (isConverted)
                {
                    this.SaveSuccessArchiveReport(chapter, location);
                }

                // check if upload or not.
                bool isSync = this.IsChapterSync(chapter, checksum, location, progressInfo);
                // save report.
                if (isSync)
                {
                    this.SaveSuccessUploadReport(chapter, location);
                }

                // cached file.
                if (location == cacheLocation)
                {
                    // ignore converted file.
                    if (isConverted)
                    {
                        continue;
                    }
                    else
                    {
                        file = this.GetRepositoryFileInfo(chapter, checksum, location, progressInfo, cacheLocation);
                        yield return file;
                    }
                }
                else
                {
                    // other location. such as /library folder.

                    // ignore sync or converted file.
                    if (isSync || isConverted)
                    {
                        continue;
                    }
                    else
                    {
                        file = this.GetRepositoryFileInfo(chapter, checksum, location, progressInfo, cacheLocation);
                        yield return file;
                    }
                }
            }
        }

        /// <summary>
        /// Gets repository file info.
        /// </summary>
        /// <param name="chapter">Chapter</param>
        /// <param name="checksum">File checksum.</param>
        /// <param name="location">File location.</param>
        /// <param name="progressInfo">Progress info.</param>
        /// <param name="cacheLocation">Cached type location.</param>
        /// <returns>Repository file info.</returns>
        private RepositoryFileInfo GetRepositoryFileInfo(ElvaRiaPackageUtil.ClkPackage.Chapter chapter, Guid checksum,
            DataLocations location, FileSearchProgress progressInfo, DataLocations cacheLocation)
        {
            FileInfo file = new FileInfo(chapter.Path);
            RepositoryFileInfo info = new RepositoryFileInfo()
            {
                Checksum = checksum,
                FilePath = chapter.Path,
                Location = location,
                LocalCacheLocation = cacheLocation,
                RepositoryType = RepositoryTypes.Library,
                StreamCreator = () =>
                {
                    var path = chapter.Path;
                    return new ElvaRiaPackageUtil.CvReader.CvDecryptedFileStream(path);
                },
                Size = file.Length,
                Id = chapter.ID
            };

            progressInfo.LastResult = info;

            if (this.IsChapterValid(chapter, progressInfo))
            {
                var pkg = chapter.Record;
                var activity = string.Format("{0}, Chapter {1} ({2})",
                    pkg.Title, chapter.Number, location);
                progressInfo.Activity = activity;
                return info;
            }

            // invalid
            return null;
        }

        /// <summary>
        /// Find all sycn file info data locations.
        /// </summary>
        /// <param name="package">ElvaRia package.</param>
        /// <returns>Sync data locations.</returns>
        private List<DataLocations> GetSyncLocations(ClkPackage package)
        {
            var analyzer = this.GetService<RecordResolutionAnalyzer>();
            var locations = analyzer.GetRecordDataLocations(package);
            var list = new List<DataLocations>();
            if (this.Locations != null)
            {
                list.AddRange(this.Locations);
            }

            if (locations != null)
            {
                list.AddRange(locations);
            }

            return list;
        }

        /// <summary>
        /// Gets caehed type location.
        /// </summary>
        /// <param name="package">ElvaRia package.</param>
        /// <returns>Cache type location.</returns>
        private DataLocations GetCacheLocation(ClkPackage package)
        {
            var analyzer = this.GetService<RecordResolutionAnalyzer>();
            var highestLocation = analyzer.GetHighestQualityDataLocation(package);
            return highestLocation;
        }

        /// <summary>
        /// Creates sync reports.
        /// </summary>
        /// <param name="package">ElvaRia package.</param>
        /// <param name="location">Data location type.</param>
        private void InitializeLocationReport(ClkPackage package,
            ElvaRia.Upload.Components.Controller.Database.DataLocations location)
        {
            // chapter.
            var chapter = package.Chapters.FirstOrDefault();
            int id = chapter.ID;
            var resolution = location.ConvertToResolution();
            SyncReport report = new SyncReport()
            {
                ChapterId = id,
                Message = null,
                ReportType = SyncReportTypes.Available,
                Resolution = resolution
            };
            
            var manager = this.GetService<ISyncReportManager>();
            manager.SaveReport(report);
        }

        /// <summary>
        /// Gets chapter checksum.
        /// </summary>
        /// <param name="chapter">Chapter</param>
        /// <returns>Checksum.</returns>
        private Guid GetChapterChecksum(ClkPackage.Chapter chapter)
        {
            ILibraryInfoManager manager = this.GetService<ILibraryInfoManager>();
            Guid checksum = manager.GetChapterChecksum(chapter.ID);
            return checksum;
        }

        /// <summary>
        /// Check if chapter is sync or not.
        /// </summary>
        /// <param name="chapter">Chapter.</param>
        /// <param name="checksum">File checksum.</param>
        /// <param name="location">Data location.</param>
        /// <param name="progressInfo">Progress info.</param>
        /// <returns>True if file is sync, otherwise false.</returns>
        private bool IsChapterSync(ClkPackage.Chapter chapter, Guid checksum,
            DataLocations location, FileSearchProgress progressInfo)
        {
            string activity = string.Format("Checking {0} (Chapter {1}) online status ({2})...",
                chapter.Record.Title, chapter.Number, location);
            progressInfo.Activity = activity;
            ElvaRia.Upload.Components.Controller.Database.FileSyncManager syncManager = this.GetService<FileSyncManager>();
            bool isSync = syncManager.IsDataSync(checksum.ToUpper(), true, location);
            return isSync;
        }

        private bool IsChapterConverted(ClkPackage.Chapter chapter, DataLocations location)
        {
            string cachedFolderPath = this.LocalCacheDirPath;
            string checksum = chapter.Checksum;
            var path = FilePathFinder.GetCachedFilePath(cachedFolderPath, checksum, location);
            FileInfo file = new FileInfo(path);
            if (file.Exists && file.Length > 0)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Checks if a chapter is valid or not.
        /// </summary>
        /// <param name="chapter">A chapter.</param>
        /// <param name="progressInfo">Progress info.</param>
        /// <returns>True if valid, otherwise false.</returns>
        private bool IsChapterValid(ClkPackage.Chapter chapter, FileSearchProgress progressInfo)
        {
            if (string.IsNullOrEmpty(chapter.Path))
            {
                var activity = string.Format("cannot find file. {0}, Chapter{1}",
                    chapter.Record.Title, chapter.Number);
                progressInfo.Activity = activity;
                var logger = this.GetService<ILogWriter>();
                logger.WriteLine(activity);
                return false;
            }

            if (!File.Exists(chapter.Path))
            {
                string activity = string.Format("cannot find file; file not exists. {0}, Chapter {1}",
                    chapter.Record.Title, chapter.Number);
                progressInfo.Activity = activity;
                ILogWriter logger = this.GetService<ILogWriter>();
                logger.WriteLine(activity);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Gets library video record id.
        /// </summary>
        /// <returns>Library video record id.</returns>
        private List<int> GetRecordIds()
        {
            ILibraryInfoManager manager = this.GetService<ILibraryInfoManager>();
            List<int> recordIds = manager.GetRecordIds().ToList();
            return recordIds;
        }

        private void SaveSuccessArchiveReport(ClkPackage.Chapter chapter, DataLocations location)
        {
            int id = chapter.ID;
            var resolution = location.ConvertToResolution();
            SyncReport report = new SyncReport()
            {
                ChapterId = id,
                Message = null,
                ReportType = SyncReportTypes.ConvertSuccessfully,
                Resolution = resolution
            };

            ISyncReportManager manager = this.GetService<ISyncReportManager>();
            manager.SaveReport(report);
        }

        private void SaveSuccessUploadReport(ClkPackage.Chapter chapter, DataLocations location)
        {
            int id = chapter.ID;
            var resolution = location.ConvertToResolution();
            SyncReport report = new SyncReport()
            {
                ChapterId = id,
                Message = null,
                ReportType = SyncReportTypes.UploadSuccessfully,
                Resolution = resolution
            };
            ISyncReportManager manager = this.GetService<ISyncReportManager>();
            manager.SaveReport(report);
        }
        #endregion
    }
}
