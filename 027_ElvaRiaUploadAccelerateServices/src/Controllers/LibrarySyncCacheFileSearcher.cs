using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using ElvaRia.Data.Local;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Accelerate.Extensions;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Conversion;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Data;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.CvReader;

namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
    internal class LibrarySyncCacheFileSearcher : IDisposable, IServiceProvider, IFileSearcher
    {
        #region Inner Types

        private class SearchPosition
        {
            public int RecordId { get; set; }
            public int ChapterNumber { get; set; }
        }

        #endregion

        #region Fields

        private bool disposed;
        
        private ServiceContainer services;

        private SearchPosition lastPosition;

        private List<DataLocations> locationQualityOrders;
        
        #endregion

        #region Properties

        public bool CheckSyncStatus { get; set; }
        public bool CheckCacheStatus { get; set; }
        public string BinaryDirPath { get; set; }
        public string DatabaseFilePath { get; set; }

        public List<DataLocations> Locations { get; set; }

        public string LocalCacheDataPath { get; set; }

        #endregion

        #region Constructors

        public LibrarySyncCacheFileSearcher(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            this.locationQualityOrders = new List<DataLocations> 
                                            {
                                                DataLocations.Component_480, 
                                                DataLocations.Component_720, 
                                                DataLocations.Component_Source, 
                                                DataLocations.Video_480, 
                                                DataLocations.Video_720, 
                                                DataLocations.Video_Source 
                                            };

            this.lastPosition = null;
        }

        #endregion

        #region Destructor

        ~LibrarySyncCacheFileSearcher()
        {
            this.Dispose(false);
        }

        #endregion

        #region Methods
        
        private IEnumerable<RepositoryFileInfo> GetLibraryFiles(FileSearchPara para)
        {
            FileSearchProgress progressInfo = para.ProgressInfo;
            progressInfo.SearchState = FileSearchStates.Started;
            progressInfo.Activity = null;
            progressInfo.LastResult = null;

            progressInfo.SearchState = FileSearchStates.Processing;

            int recordId = 0;

            if (this.lastPosition != null)
            {
                recordId = this.lastPosition.RecordId;
            }
            else
            {
                recordId = this.GetNextRecordId(0);
                this.lastPosition = new SearchPosition { RecordId = recordId, ChapterNumber = 0 };
            }

            string binaryDirPath = this.BinaryDirPath;
            string dbFilePath = this.DatabaseFilePath;
            string localCacheDataPath = this.LocalCacheDataPath;

            Action action = null;
            var datasource = new DirectLibraryOnlineServiceDataSource(this);

            try
            {
                datasource.BinaryDirPath = binaryDirPath;
                datasource.DatabaseFilePath = dbFilePath;
                datasource.LocalCacheDirPath = localCacheDataPath;

                action = delegate
                    {
                        datasource.LoadAllLibraryVideos();
                    };

                action.TryToDo();
                
                while (recordId > 0)
                {
                    using (var package = new ClkPackage())
                    {
                        package.ReadLibraryRecord(recordId, datasource);                        

                        recordId = this.GetNextRecordId(recordId);

                        progressInfo.Activity = string.Format("Checking {0} online status...", package.Title);

                        //did not found the library or it is not an online file anymore
                        if (package.Chapters == null || package.Chapters.Count() <= 0)
                        {
                            this.lastPosition.RecordId = recordId;
                            continue;
                        }

                        //changing file save location is outdated and because cached file may still exist in tables and files
                        //so we even should not need to check it. but for the cache cleanup issue, 
                        //we need to make sure both type of location are all considered, and using the newest service is enough
                        DataLocations cacheLocation = this.GetCacheLocation(package); //find the cache location - best quality location
                        List<DataLocations> orderedLocations = this.GetLocations(cacheLocation);

                        this.InitializeLocationReport(package, cacheLocation);

                        foreach (DataLocations location in orderedLocations)
                        {
                            this.InitializeLocationReport(package, location);
                        }

                        foreach (var chapter in package.Chapters)
                        {
                            if (chapter.Number <= this.lastPosition.ChapterNumber)
                            {
                                continue;
                            }

                            this.lastPosition.ChapterNumber = chapter.Number;

                            Guid checksum = this.GetChapterChecksum(chapter);
                            if (checksum == default(Guid) || !File.Exists(chapter.Path))
                            {
                                continue;
                            }

                            //because last sync location may have changed, 
                            //we need to check all locations that may be ever got uploaded before
                            foreach (DataLocations location in orderedLocations.Distinct())
                            {
                                var processed = false;

                                if (!processed)
                                {
                                    processed = this.DoesChapterNeedSync(chapter, checksum, location, progressInfo);

                                    if (!processed)
                                    {
                                        this.SaveSuccessUploadReport(chapter, location);
                                    }
                                }

                                if (!processed)
                                {
                                    processed = this.DoesChapterNeedCache(chapter, checksum, location, cacheLocation, progressInfo);

                                    if (!processed)
                                    {
                                        this.CleanCacheData(chapter.Checksum);
                                        this.SaveSuccessArchiveReport(chapter, location);
                                    }
                                }

                                var lengthInfo = new FileInfo(chapter.Path);

                                var fileInfo = new RepositoryFileInfo
                                {
                                    Checksum = checksum,
                                    FilePath = chapter.Path,
                                    Location = location,
                                    LocalCacheLocation = cacheLocation,
                                    RepositoryType = RepositoryTypes.Library,
                                    StreamCreator = delegate
                                    {
                                        string path = chapter.Path;
                                        return new CvDecryptedFileStream(path);
                                    },
                                    Size = lengthInfo.Length,
                                    Id = chapter.ID,
                                    Duration = chapter.Time
                                };

                                progressInfo.LastResult = fileInfo;

                                if (processed && this.IsChapterValid(chapter, progressInfo))
                                {
                                    var activity = string.Format("{0}, Chapter {1} ({2})", package.Title, chapter.Number, location);
                                    progressInfo.Activity = activity;

                                    yield return fileInfo;
                                }
                            }
                        }

                        //move to next record; clear the chapter history
                        this.lastPosition.ChapterNumber = 0;
                        this.lastPosition.RecordId = recordId;
                    }
                }

                progressInfo.SearchState = FileSearchStates.Finished;
            }
            finally
            {
                if (datasource != null)
                {
                    datasource.Dispose();
                }
            }
        }
        
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        Stream IFileSearcher.GetDataStream(Guid checksum)
        {
            Stream stream = this.GetDecryptedChapterFileStream(checksum);
            
            return stream;
        }

        IEnumerable<RepositoryFileInfo> IFileSearcher.GetFiles(FileSearchPara para)
        {
            IEnumerable<RepositoryFileInfo> results = this.GetLibraryFiles(para);

            return results;
        }

        #region Common private methods

        private int GetNextRecordId(int recordId)
        {
            var infoManager = this.GetService<ILibraryInfoManager>();

            List<int> ids = infoManager.GetRecordIds().ToList();

            if (ids.Count <= 0)
            {
                return 0;
            }

            int recordIndex = ids.IndexOf(recordId);

            int nextRecordId = 0;

            if (recordIndex < 0)
            {
                nextRecordId = ids[0];
            }
            else
            {
                if (ids.Count <= recordIndex + 1)
                {
                    return 0;
                }

                nextRecordId = ids[recordIndex + 1];
            }

            return nextRecordId;
        }

        private Guid GetChapterChecksum(ClkPackage.Chapter chapter)
        {
            var infoManager = this.GetService<ILibraryInfoManager>();

            Guid guidChecksum = infoManager.GetChapterChecksum(chapter.ID);

            return guidChecksum;
        }

        private bool IsChapterCached(string localCacheDataPath, string checksum, DataLocations location)
        {
            string filePath = FilePathFinder.GetCachedFilePath(localCacheDataPath, checksum, location);

            bool exists = File.Exists(filePath);
            return exists;
        }

        private List<DataLocations> GetLocations(DataLocations cacheLocation)
        {
            //here we need to chech all service lower than or equal the cacheLocation.
            //because higher services exist but file checksum changed does not mean we do not need cache 
            //this chapter anymore. we just need sync it to new higher services and do not need cache it again because
            //higher service content can be found when lookup cache anyway.

            var locations = new List<DataLocations>();

            if (Locations != null)
            {
                locations.AddRange(Locations);
            }

            locations.Add(cacheLocation);

            return locations.Distinct().Where(dl => dl <= cacheLocation).ToList();
        }

        private DataLocations GetCacheLocation(ClkPackage clkPkg)
        {
            var resolver = this.GetService<RecordResolutionResolver>();

            DataLocations dataLocation = resolver.GetHighestQualityLocation(clkPkg);

            return dataLocation;
        }

        private bool DoesChapterNeedSync(ClkPackage.Chapter chapter, Guid checksum, DataLocations location, FileSearchProgress progressInfo)
        {
            if (this.CheckSyncStatus)
            {
                progressInfo.Activity = string.Format("Checking {0} (Chapter {1}) online status ({2})...",
                    chapter.Record.Title, chapter.Number, location);

                var syncManager = this.GetService<FileSyncManager>();

                if (!syncManager.IsDataSync(checksum.ToUpper(), true, location))
                {   
                    return true;
                }
            }

            return false;
        }

        private bool DoesChapterNeedCache(ClkPackage.Chapter chapter, Guid checksum, DataLocations location, DataLocations cacheLocation, FileSearchProgress progressInfo)
        {
            if (this.CheckCacheStatus)
            {
                progressInfo.Activity = string.Format("Checking {0} (Chapter {1}) cache status ({2})...",
                    chapter.Record.Title, chapter.Number, location);

                if (this.DoesHigherQualityExist(checksum, cacheLocation))
                {   
                    return false;
                }

                string localCacheDataPath = this.LocalCacheDataPath;
                string checksumName = checksum.ToUpper();

                bool isLowerQuality = this.IsLowerQuality(checksum, location, cacheLocation);

                if (!isLowerQuality && !this.IsChapterCached(localCacheDataPath, checksumName, location))
                {
                    return true;
                }
            }

            return false;
        }

        private bool IsLowerQuality(Guid checksum, DataLocations location, DataLocations cacheLocation)
        {
            int locationIndex = this.locationQualityOrders.IndexOf(location);
            int cacheLocIndex = this.locationQualityOrders.IndexOf(cacheLocation);

            bool isLowerQuality = cacheLocIndex > locationIndex;

            return isLowerQuality;
        }

        private bool DoesHigherQualityExist(Guid checksum, DataLocations cacheLocation)
        {
            int cacheLocIndex = this.locationQualityOrders.IndexOf(cacheLocation);

            if (cacheLocIndex < 0)
            {
                return false;
            }

            int locationCount = this.locationQualityOrders.Count;

            if (cacheLocIndex >= locationCount - 1)
            {
                return false;
            }   

            string localCacheDataPath = this.LocalCacheDataPath;
            string checksumName = checksum.ToUpper();

            //look up cached packages to make sure if we need process this file
            for (int j = cacheLocIndex + 1; j < this.locationQualityOrders.Count; j++)
            {
                DataLocations tempLocation = this.locationQualityOrders[j];
                
                //judge the existence of Chapter instead of Package
                if (this.IsChapterCached(localCacheDataPath, checksumName, tempLocation))
                {
                    return true;
                }
            }

            return false;
        }
        
        private bool IsChapterValid(ClkPackage.Chapter chapter, FileSearchProgress progressInfo)
        {
            if (string.IsNullOrEmpty(chapter.Path))
            {
                string activity = string.Format("cannot find file. {0}, Chapter{1}",
                    chapter.Record.Title, chapter.Number);

                progressInfo.Activity = activity;

                ILogWriter logWriter = this.GetService<ILogWriter>();
                logWriter.WriteLine(activity);

                return false;
            }
            else if (!File.Exists(chapter.Path))
            {
                string activity = string.Format("cannot find file; file not exists. {0}, Chapter {1}",
                    chapter.Record.Title, chapter.Number);

                progressInfo.Activity = activity;

                ILogWriter logWriter = this.GetService<ILogWriter>();
                logWriter.WriteLine(activity);

                return false;
            }
            else if (VideoUtility.ValidateVideoFileSize(chapter) != VideoValidationStatus.NoError)
            {
                var activity =
                    string.Format(
                        "The actual file size does not match the file size in database; Video Title: {0}; Chapter Number: {1}",
                        chapter.Record.Title, chapter.Number);

                progressInfo.Activity = activity;

                ILogWriter logWriter = this.GetService<ILogWriter>();
                logWriter.WriteLine(activity);

                return false;
            }

            return true;
        }

        #endregion

        #region Service

        private Stream GetDecryptedChapterFileStream(Guid checksum)
        {
            var infoManager = this.GetService<ILibraryInfoManager>();

            IDictionary<int, LibraryVideoChapterInfo> chapters = infoManager.GetChapters();
            IEnumerable<LibraryVideoChapterInfo> videos = chapters
                .Where(p => p.Value.Checksum != null && p.Value.Checksum.Value == checksum)
                .Select(p => p.Value);

            foreach (LibraryVideoChapterInfo video in videos)
            {
                FileInfo fileInfo = video.GetFileInfo(this.BinaryDirPath);
                if (fileInfo.Exists && fileInfo.Length > 0)
                {
                    Stream stream = new CvDecryptedFileStream(fileInfo.FullName);
                    return stream;
                }
            }

            return null;
        }

        private void CleanCacheData(string checksumStr)
        {
            var cacheManager = this.GetService<ICacheDataManager>();

            if (cacheManager == null)
            {
                return;
            }

            try
            {
                var checksum = new Guid(checksumStr);
                cacheManager.CleanCacheData(checksum);
            }
            catch
            {
            }
        }

        private void InitializeLocationReport(ClkPackage package, DataLocations location)
        {
            //verify location report
            ClkPackage.Chapter firstChapter = package.Chapters.FirstOrDefault();

            int chapterId = firstChapter.ID;
            FileResolutions resolution = DataLocationsExtension.ConvertToResolution(location);

            var report = new SyncReport
            {
                ChapterId = chapterId,
                Message = null,
                ReportType = SyncReportTypes.None,
                Resolution = resolution
            };

            var reportManager = this.GetService<ISyncReportManager>();
            reportManager.SaveReport(report);
        }

        private void SaveSuccessArchiveReport(ClkPackage.Chapter chapter, DataLocations location)
        {
            int chapterId = chapter.ID;
            FileResolutions resolution = DataLocationsExtension.ConvertToResolution(location);

            var report = new SyncReport
            {
                ChapterId = chapterId,
                Message = null,
                ReportType = SyncReportTypes.ArchiveSuccess,
                Resolution = resolution
            };

            var reportManager = this.GetService<ISyncReportManager>();
            reportManager.SaveReport(report);
        }

        private void SaveSuccessUploadReport(ClkPackage.Chapter chapter, DataLocations location)
        {
            int chapterId = chapter.ID;
            FileResolutions resolution = DataLocationsExtension.ConvertToResolution(location);

            var report = new SyncReport
            {
                ChapterId = chapterId,
                Message = null,
                ReportType = SyncReportTypes.VsmUploadSuccess,
                Resolution = resolution
            };

            var reportManager = this.GetService<ISyncReportManager>();
            reportManager.SaveReport(report);
        }

        #endregion

        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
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

        #endregion
    }


}
