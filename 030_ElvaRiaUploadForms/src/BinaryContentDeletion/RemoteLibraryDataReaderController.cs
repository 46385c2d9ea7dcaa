/*
 * Wraps a library data reader obtained from the parent service provider with a file cache in the
 * temp folder. Each read first tries the cached entry. UseCacheDataOnly answers from cache alone,
 * UseCacheWhenPossible answers from cache when the entry passes its validity check, and otherwise
 * the reader is called. After a fetch, writing the result back to the cache is handed to a
 * QueuedActionManager with a priority and a key, so the caller gets the fetched data without
 * waiting for disk writes. The partial class parts hold the per-kind file naming, validation and
 * merge logic.
 */
using System;
using System.ComponentModel.Design;
using System.IO;
using System.Text.RegularExpressions;
using ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal partial class RemoteLibraryDataReaderController : IDisposable, IServiceProvider, ILibraryDataReader
    {
        /// <summary>
        /// Set once Dispose has run, so the services container is disposed only once.
        /// </summary>
        private bool disposed = false;
        /// <summary>
        /// Local container chained to the parent provider. Only the QueuedActionManager is
        /// registered here; any other service lookup goes on to the parent.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// Relative to the user's temp folder, e.g.
        /// %TEMP%\ElvaRia\BinaryContentDeletion\LibraryData.
        /// </summary>
        private const string CACHE_DIR_NAME = @"ElvaRia\BinaryContentDeletion\LibraryData";
        /// <summary>
        /// Every cache file name ends with this extension, and ClearCacheData builds its delete
        /// pattern from it.
        /// </summary>
        private const string CACHE_FILE_EXTENSION = ".dat";

        #region read library data settings
        /// <summary>
        /// When true, the category-list and chapter-list reads never call the reader and return
        /// cached data or an empty array. GetCategory returns null on a miss.
        /// </summary>
        private bool useCacheDataOnly;
        /// <summary>
        /// When true, a cached entry that passes its validity check is returned instead of
        /// fetching.
        /// </summary>
        private bool useCacheWhenPossible;
        /// <summary>
        /// Absolute cache folder, resolved and created once in the constructor. All per-kind file
        /// paths are combined from it.
        /// </summary>
        private string cacheDirPath;
        #endregion

        /// <summary>
        /// Runs the cache write-backs queued after each fetch; it is created with this object as
        /// its service provider.
        /// </summary>
        private QueuedActionManager queuedActionMgr;

        /// <summary>
        /// Standard dispose pattern: disposing the services container and suppressing the
        /// finalizer.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposing flag is not consulted, so the finalizer path also disposes the container;
        /// any exception from that is swallowed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                }

                this.disposed = true;
            }
        }

        /// <summary>
        /// Returns null rather than throwing when no container exists.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }

            return null;
        }

        /// <summary>
        /// Flow shared by the reads: load the cached entry (any read error becomes a miss), answer
        /// from cache if the mode allows, otherwise fetch and queue a write-back. For example, with
        /// only UseCacheWhenPossible set and a cached entry lacking a Title, the reader is called
        /// and the fetched data is merged into that cached entry.
        /// </summary>
        LibraryCategoryData ILibraryDataReader.GetCategory(int categoryId)
        {
            LibraryCategoryData category = null;
            DatabaseCategoryResult categoryResult = null;
            try
            {
                categoryResult = GetCategoryResultFromCache(categoryId);
            }
            catch
            {
            }

            // In cache-only mode any cached entry is returned even if it fails
            // IsCategoryResultValid. A miss gives null.
            if (useCacheDataOnly)
            {
                if (categoryResult != null)
                {
                    category = DatabaseResultConverter.ConvertToLibraryCategoryData(categoryResult);
                    return category;
                }
                return null;
            }

            if (useCacheWhenPossible)
            {
                if (IsCategoryResultValid(categoryResult))
                {
                    category = DatabaseResultConverter.ConvertToLibraryCategoryData(categoryResult);
                    return category;
                }
            }

            // The reader is resolved through this object's services, which hold only
            // QueuedActionManager locally, so it comes from the parent provider.
            var reader = this.GetService<ILibraryDataReader>();
            category = reader.GetCategory(categoryId);

            try
            {
                // The write-back captures the fetched category and the earlier cached entry, which
                // it merges into. The key "category_{id}" is handed to the queue with the action.
                // A failure to queue is ignored and the fetched data is still returned.
                queuedActionMgr.QueueAction(() => SaveLibraryCategoryData(category, categoryResult), QueuedActionManager.Priorities.Low, string.Format("category_{0}", categoryId));
            }
            catch
            {
            }

            return category;
        }

        /// <summary>
        /// Cache-only mode returns an empty array, not null, when no child list is cached.
        /// </summary>
        LibraryCategoryData[] ILibraryDataReader.GetChildCategories(int categoryId)
        {
            LibraryCategoryData[] childCategories = null;
            DatabaseCategoryResult categoryResult = null;
            try
            {
                categoryResult = GetCategoryResultFromCache(categoryId);
            }
            catch
            {
            }

            if (useCacheDataOnly)
            {
                if (IsCategoryResultChildCategoriesValid(categoryResult))
                {
                    childCategories = DatabaseResultConverter.ConvertToLibraryCategoryDataArray(categoryResult.ChildCategories);
                    return childCategories;
                }
                return new LibraryCategoryData[] { };
            }

            if (useCacheWhenPossible)
            {
                if (IsCategoryResultChildCategoriesValid(categoryResult))
                {
                    childCategories = DatabaseResultConverter.ConvertToLibraryCategoryDataArray(categoryResult.ChildCategories);
                    return childCategories;
                }
            }

            var reader = this.GetService<ILibraryDataReader>();
            childCategories = reader.GetChildCategories(categoryId);

            try
            {
                // Queued at Normal priority, above the Low priority used for single category
                // writes. Saving the list also fans out to each child category's file.
                queuedActionMgr.QueueAction(() => SaveLibraryCategoryDataChildCategories(childCategories, categoryId, categoryResult), QueuedActionManager.Priorities.Normal, string.Format("category_{0}_child_categories", categoryId));
            }
            catch
            {
            }

            return childCategories;
        }

        /// <summary>
        /// Same flow as GetChildCategories, using the cached category's ChildRecords list.
        /// </summary>
        LibraryRecordData[] ILibraryDataReader.GetChildRecords(int categoryId)
        {
            LibraryRecordData[] records = null;
            DatabaseCategoryResult categoryResult = null;
            try
            {
                categoryResult = GetCategoryResultFromCache(categoryId);
            }
            catch
            {
            }

            if (useCacheDataOnly)
            {
                if (IsCategoryResultChildRecordsValid(categoryResult))
                {
                    records = DatabaseResultConverter.ConvertToLibraryRecordDataArray(categoryResult.ChildRecords);
                    return records;
                }
                return new LibraryRecordData[] { };
            }

            if (useCacheWhenPossible)
            {
                if (IsCategoryResultChildRecordsValid(categoryResult))
                {
                    records = DatabaseResultConverter.ConvertToLibraryRecordDataArray(categoryResult.ChildRecords);
                    return records;
                }
            }

            var reader = this.GetService<ILibraryDataReader>();
            records = reader.GetChildRecords(categoryId);

            try
            {
                // Writing back stores the record list on the category entry and also writes each
                // record's own file.
                queuedActionMgr.QueueAction(() => SaveLibraryCategoryDataChildRecords(records, categoryId, categoryResult), QueuedActionManager.Priorities.Normal, string.Format("category_{0}_child_records", categoryId));
            }
            catch
            {
            }

            return records;
        }

        /// <summary>
        /// There is no UseCacheDataOnly branch here. With only that flag set, a record is still
        /// fetched from the reader; the cache answers only under UseCacheWhenPossible.
        /// </summary>
        LibraryRecordData ILibraryDataReader.GetRecord(int recordId)
        {
            LibraryRecordData record = null;
            DatabaseRecordResult recordResult = null;
            try
            {
                recordResult = GetRecordResultFromCache(recordId);
            }
            catch
            {
            }

            if (useCacheWhenPossible)
            {
                if (IsRecordResultValid(recordResult))
                {
                    record = DatabaseResultConverter.ConvertToLibraryRecordData(recordResult);
                    return record;
                }
            }

            var reader = this.GetService<ILibraryDataReader>();
            record = reader.GetRecord(recordId);

            try
            {
                // Queued at Low priority with key "record_{id}", merging into the record entry
                // loaded above if there was one.
                queuedActionMgr.QueueAction(() => SaveLibraryRecordData(record, recordResult), QueuedActionManager.Priorities.Low, string.Format("record_{0}", recordId));
            }
            catch
            {
            }

            return record;
        }

        /// <summary>
        /// Cache-only mode returns an empty array when the cached record has no chapters or no
        /// entry exists, since the validity check also rejects an empty list.
        /// </summary>
        LibraryChapterData[] ILibraryDataReader.GetChildChapters(int recordId)
        {
            LibraryChapterData[] chapters = null;
            DatabaseRecordResult recordResult = null;
            try
            {
                recordResult = GetRecordResultFromCache(recordId);
            }
            catch
            {
            }

            if (useCacheDataOnly)
            {
                if (IsRecordResultChildChaptersValid(recordResult))
                {
                    chapters = DatabaseResultConverter.ConvertToLibraryChapterDataArray(recordResult.Chapters);
                    return chapters;
                }
                return new LibraryChapterData[] { };
            }

            if (useCacheWhenPossible)
            {
                if (IsRecordResultChildChaptersValid(recordResult))
                {
                    chapters = DatabaseResultConverter.ConvertToLibraryChapterDataArray(recordResult.Chapters);
                    return chapters;
                }
            }

            var reader = this.GetService<ILibraryDataReader>();
            chapters = reader.GetChildChapters(recordId);

            try
            {
                // Saving the chapter list rewrites the record entry's Chapters and then each
                // chapter's file.
                queuedActionMgr.QueueAction(() => SaveLibraryRecordDataChildChapters(chapters, recordId, recordResult), QueuedActionManager.Priorities.Low, string.Format("record_{0}_child_chapters", recordId));
            }
            catch
            {
            }

            return chapters;
        }

        /// <summary>
        /// Like GetRecord, there is no cache-only branch; only UseCacheWhenPossible with a valid
        /// cached chapter avoids the reader.
        /// </summary>
        LibraryChapterData ILibraryDataReader.GetChapter(int chapterId)
        {
            LibraryChapterData chapter = null;
            DatabaseChapterResult chapterResult = null;
            try
            {
                chapterResult = GetChapterResultFromCache(chapterId);
            }
            catch
            {
            }

            if (useCacheWhenPossible)
            {
                if (IsChapterResultValid(chapterResult))
                {
                    chapter = DatabaseResultConverter.ConvertToLibraryChapterData(chapterResult);
                    return chapter;
                }
            }

            var reader = this.GetService<ILibraryDataReader>();
            chapter = reader.GetChapter(chapterId);

            try
            {
                queuedActionMgr.QueueAction(() => SaveLibraryChapterData(chapter, chapterResult), QueuedActionManager.Priorities.Normal, string.Format("chapter_{0}", chapterId));
            }
            catch
            {
            }

            return chapter;
        }

        /// <summary>
        /// This reader cannot answer status queries; callers get NotSupportedException.
        /// </summary>
        int[] ILibraryDataReader.GetRecordIdsByLibraryFileStatus(LibraryFileStatus libraryFileStatus)
        {
            throw new NotSupportedException();
        }

        public bool UseCacheDataOnly
        {
            get { return useCacheDataOnly; }
            // Assigns only on change; no notification is raised, and the new value applies from
            // the next read.
            set
            {
                if (useCacheDataOnly != value)
                {
                    useCacheDataOnly = value;
                }
            }
        }

        public bool UseCacheWhenPossible
        {
            get { return useCacheWhenPossible; }
            set
            {
                if (useCacheWhenPossible != value)
                {
                    useCacheWhenPossible = value;
                }
            }
        }

        /// <summary>
        /// Both cache flags start false, so every read goes to the reader until a caller opts in.
        /// The cache folder is created here, so construction fails if the temp folder cannot be
        /// written.
        /// </summary>
        public RemoteLibraryDataReaderController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);

            useCacheDataOnly = false;
            useCacheWhenPossible = false;
            cacheDirPath = GetCacheDirPath();

            queuedActionMgr = new QueuedActionManager(this);
            services.AddService(typeof(QueuedActionManager), queuedActionMgr);
        }

        /// <summary>
        /// Finalizer path; it calls the same cleanup as Dispose.
        /// </summary>
        ~RemoteLibraryDataReaderController()
        {
            Dispose(false);
        }

        /// <summary>
        /// Combines the user's temp path with CACHE_DIR_NAME and creates the folder when missing.
        /// CreateDirectory also creates any missing intermediate folders.
        /// </summary>
        private string GetCacheDirPath()
        {
            string cacheDirParentPath = Path.GetTempPath();
            string cacheDirPath = Path.Combine(cacheDirParentPath, CACHE_DIR_NAME);
            if (!Directory.Exists(cacheDirPath))
            {
                Directory.CreateDirectory(cacheDirPath);
            }
            return cacheDirPath;
        }

        /// <summary>
        /// Deletes only files whose names contain word characters, an underscore, digits and the
        /// extension, as in "category_42.dat". Other files in the folder are skipped. A file that
        /// cannot be deleted is ignored, so the remaining files are still processed.
        /// </summary>
        public void ClearCacheData()
        {
            var dirPath = this.cacheDirPath;
            var filePattern = new Regex(string.Format("[\\w]+_[\\d]+{0}", CACHE_FILE_EXTENSION));
            var filePaths = Directory.GetFiles(dirPath);
            foreach (var filePath in filePaths)
            {
                var fileName = Path.GetFileName(filePath);
                if (!filePattern.IsMatch(fileName))
                {
                    continue;
                }
                try
                {
                    File.Delete(filePath);
                }
                catch
                {

                }
            }
        }
    }
}
