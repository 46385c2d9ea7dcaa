/*
 * Exposes a library of categories, records and chapters through ILibraryDataReader by reading the
 * raw tables of a lazily built DirectLibraryDataSource and mapping each row to a data model. The
 * three path properties must be set before the first read or LoadLibraryData call, because the
 * data source copies them only when it is first created. Every reader method goes through the same
 * Lazy instance, so the first call creates the data source and later calls reuse it. Services are
 * resolved from an own ServiceContainer chained to the parent provider, and Dispose releases both
 * the container and any created data source.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Runtime.Caching;
using ElvaRia.Data.Local;
using ElvaRia.Upload.Components.Data;
using ElvaRiaPackageUtil;

namespace ElvaRia.Library.Components.Host.Controllers {
    public class SingleLoadLibraryDataReader : IDisposable, IServiceProvider, ILibraryDataReader {

        public string BinaryDirPath {
            get { return binaryDirPath; }
            // Only a changed value is stored, expanded to an absolute path by Path.GetFullPath, so
            // a relative path is resolved against the current directory at assignment time.
            set { if(binaryDirPath != value) binaryDirPath = Path.GetFullPath(value); }
        }

        public string DatabaseFilePath {
            get { return databaseFilePath; }
            set { if(databaseFilePath != value) databaseFilePath = Path.GetFullPath(value); }
        }

        public string LocalCacheDirPath {
            get { return localCacheDirPath; }
            set { if(localCacheDirPath != value) localCacheDirPath = Path.GetFullPath(value); }
        }

        public SingleLoadLibraryDataReader(IServiceProvider parentProvider) {
            services = new ServiceContainer(parentProvider);
            allFileStatus = GetAllFileStatus();
            // The lambda reads the path fields when Value is first touched, not now, so later
            // changes to the properties still apply up to that moment and are ignored after it.
            datasource = new Lazy<DirectLibraryDataSource>(() => new DirectLibraryDataSource(this) {
                BinaryDirPath = binaryDirPath,
                DatabaseFilePath = databaseFilePath,
                LocalCacheDirPath = localCacheDirPath,
            });
        }

        ~SingleLoadLibraryDataReader() {
            Dispose(false);
        }
        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);;
        }

        /// <summary>
        /// Errors from each release are swallowed so one failure does not stop the other, and the
        /// data source is disposed only if it was ever created, which avoids building it just to
        /// dispose it.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if(disposed) return;
            try {
                services.Dispose();
            }
            catch { }
            try {
                if(datasource.IsValueCreated)
                    datasource.Value.Dispose();
            }
            catch { }
            disposed = true;

        }

        object IServiceProvider.GetService(Type serviceType) {
            // ServiceContainer answers from its own registrations and then falls back to the
            // parent provider given to the constructor.
            return services != null ? services.GetService(serviceType) : null;
        }

        LibraryCategoryData ILibraryDataReader.GetCategory(int categoryId) {
            return GetCategoryFromDataSource(categoryId);
        }
        LibraryCategoryData[] ILibraryDataReader.GetChildCategories(int categoryId) {
            return GetChildCategoriesDataSource(categoryId);
        }

        LibraryRecordData[] ILibraryDataReader.GetChildRecords(int categoryId) {
            return GetChildRecordsFromDataSource(categoryId);
        }

        LibraryRecordData ILibraryDataReader.GetRecord(int recordId) {
            return GetRecordFromDataSource(recordId);
        }

        LibraryChapterData[] ILibraryDataReader.GetChildChapters(int recordId) {
            return GetChildChaptersFromDataSource(recordId);
        }

        LibraryChapterData ILibraryDataReader.GetChapter(int chapterId) {
            return GetChapterFromDataSource(chapterId);
        }

        int[] ILibraryDataReader.GetRecordIdsByLibraryFileStatus(LibraryFileStatus libraryFileStatus) {
            throw new NotImplementedException();
        }


        /// <summary>
        /// Forces creation of the data source, using the current paths, and loads all content up
        /// front.
        /// </summary>
        public void LoadLibraryData() {
            datasource.Value.LoadAllLibraryContent();
        }

        #region local methods
        /// <summary>
        /// Combines every defined enum value with bitwise OR into one mask; with values 1, 2 and 4
        /// the result is 7.
        /// </summary>
        private LibraryFileStatus GetAllFileStatus(){
            LibraryFileStatus retVal = 0;
            var fileStatuses = Enum.GetValues(typeof(LibraryFileStatus)).Cast<LibraryFileStatus>().ToList();
            foreach(var fileStatus in fileStatuses) {
                retVal |= fileStatus;
            }

            return retVal;
        }
        private LibraryCategoryData GetCategoryModel(ElvaRiaVideo.CV_CategoriesRow categoryRow){
            var id = categoryRow.ID;
            var parentId = categoryRow.ParentID;
            var title = categoryRow.CategoryTitle;
            var retVal = new LibraryCategoryData {
                Id = id,
                ParentId = parentId,
                Title = title
            };
            return retVal;
        }
        private LibraryRecordData GetRecordModel(ElvaRiaVideo.CV_VideosRow recordRow) {
            var id = recordRow.ID;
            var objectType = recordRow.ObjectTypeID;
            var categoryId = recordRow.CategoryID;
            var title = recordRow.VideoTitle;
            var resourceURL = recordRow.HomeURL;
            // An empty or null URL yields a null tracking code instead of calling LinkController.
            var trackingCode = string.IsNullOrEmpty(resourceURL) ? null : LinkController.GetTrackingCode(resourceURL);
            var retVal = new LibraryRecordData {
                Id = id,
                ObjectType = objectType,
                ParentId = categoryId,
                Title = title,
                TrackingCode = trackingCode
            };
            return retVal;
        }
        private LibraryChapterData GetChapterModel(ElvaRiaVideo.CV_VideoChaptersRow chapterRow) {
            var id = chapterRow.ID;
            var recordId = chapterRow.VideoID;
            var title = chapterRow.ChapterTitle;
            var extension = chapterRow.FileExtension;
            var checkSum = chapterRow.Checksum;
            var fileStatus = chapterRow.FileStatus;
            // The stored size is multiplied by 1024 in long arithmetic, so a row value of 3
            // becomes 3072 and large values cannot overflow int.
            var fileSize = 1024L * chapterRow.FileSize;
            // Masking with allFileStatus drops bits that match no defined flag; a raw status of 9
            // against a mask of 7 is exposed as 1.
            var exposedFileStatus = (LibraryFileStatus)(fileStatus & (int)allFileStatus);
            var retVal = new LibraryChapterData {
                ApproximateSize = fileSize,
                Checksum = checkSum,
                FileExtension = extension,
                FileStatus = exposedFileStatus,
                Id = id,
                ParentId = recordId,
                Title = title,
            };
            return retVal;
        }

        private LibraryCategoryData GetCategoryFromDataSource(int categoryId) {
            var rawData = this.datasource.Value.RawData;
            // Returns null when no category row has the id.
            var firstRow = rawData.CV_Categories.FirstOrDefault(cr => cr.ID == categoryId);
            if(firstRow == null) return null;
            return GetCategoryModel(firstRow);
        }

        private LibraryCategoryData[] GetChildCategoriesDataSource(int categoryId) {
            var rawData = this.datasource.Value.RawData;
            // LINQ OrderBy is stable and the last call sets the main key, so children are sorted
            // by title with equal titles kept in id order.
            var childRows = rawData.CV_Categories.Where(cr => cr.ParentID == categoryId).OrderBy(cr=>cr.ID).OrderBy(cr=>cr.CategoryTitle);
            var childList = new List<LibraryCategoryData>();
            foreach(var row in childRows) {
                var childCategory = GetCategoryModel(row);
                childList.Add(childCategory);
            }
            return childList.ToArray();
        }
        private LibraryRecordData[] GetChildRecordsFromDataSource(int categoryId) {
            var rawData = this.datasource.Value.RawData;
            // Only rows whose ObjectTypeID is 1 are returned; results are ordered by title, with
            // ties in id order.
            var childRows = rawData.CV_Videos.Where(rr => (rr.CategoryID==categoryId && rr.ObjectTypeID==1)).OrderBy(rr=>rr.ID).OrderBy(cr => cr.VideoTitle);
            var childList = new List<LibraryRecordData>();
            foreach(var row in childRows) {
                var childRecord = GetRecordModel(row);
                childList.Add(childRecord);
            }
            return childList.ToArray();
        }
        private LibraryRecordData GetRecordFromDataSource(int recordId){
            var rawData = this.datasource.Value.RawData;
            // A missing id gives null rather than an exception.
            var row = rawData.CV_Videos.FirstOrDefault(rr => (rr.ID == recordId));
            if(row == null) return null;
            return GetRecordModel(row);
        }
        private LibraryChapterData[] GetChildChaptersFromDataSource(int recordId) {
            var rawData = this.datasource.Value.RawData;
            // Chapters are sorted by ChapterNumber first, then by title, then by id, because each
            // later stable OrderBy becomes the primary key.
            var childRows = rawData.CV_VideoChapters.Where(cr => cr.VideoID == recordId).OrderBy(cr=>cr.ID).OrderBy(cr=>cr.ChapterTitle).OrderBy(cr=>cr.ChapterNumber);
            var childList = new List<LibraryChapterData>();
            foreach(var row in childRows) {
                var childRecord = GetChapterModel(row);
                childList.Add(childRecord);
            }
            return childList.ToArray();
        }
        private LibraryChapterData GetChapterFromDataSource(int chapterId) {
            var rawData = this.datasource.Value.RawData;
            var row = rawData.CV_VideoChapters.FirstOrDefault(cr => (cr.ID == chapterId));
            if(row == null) return null;
            return GetChapterModel(row);
        }
        #endregion local methods

        #region local fields
        bool disposed;
        ServiceContainer services;
        string binaryDirPath;
        string databaseFilePath;
        string localCacheDirPath;
        /// <summary>
        /// Mask of all defined LibraryFileStatus flags, computed once in the constructor and
        /// applied to every chapter's status.
        /// </summary>
        LibraryFileStatus allFileStatus;
        /// <summary>
        /// Holds the single shared data source; IsValueCreated tells Dispose whether there is
        /// anything to release.
        /// </summary>
        Lazy<DirectLibraryDataSource> datasource;
        #endregion local fields

    }

}
