/*
 * Puts an in-memory cache in front of the ILibraryDataReader reached through the parent provider.
 * Categories, records and chapters each live in their own Dictionary<int, T>, stored in a
 * TemporaryList under a per-instance random key. A read takes the cached object for the id,
 * creating an empty placeholder if there is none. If the object still looks unloaded (empty Title,
 * or null Children, Records or Chapters), it is filled synchronously from the inner reader.
 * Otherwise it is returned at once and a refresh is queued on a QueuedActionManager. Refreshes
 * copy fields into the existing cached objects rather than replacing them, so every caller holding
 * a returned object sees later updates.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.Web;
using ElvaRia.Upload.Components;
using System.ComponentModel.Design;

namespace ElvaRia.Library.Components.Host.Controllers
{
    /// <summary>
    /// LibraryDataReader wrapper class that allows LibraryData queries to be cached in memory.
    /// </summary>
    [CLSCompliant(false)]
    internal class LibraryDataReaderWithMemoryCache : IDisposable, IServiceProvider, ILibraryDataReader
    {
        private bool disposed = false;
        private ServiceContainer services;
        /// <summary>
        /// Runs the background refreshes queued by the read methods. Constructed with this object,
        /// so the manager is tied to this reader.
        /// </summary>
        private QueuedActionManager queueActionMgr;

        // Use the key and hack in the cache to avoid lock contention.
        private ElvaRia.Upload.Components.Controller.Database.TemporaryList<object> libraryCache;
        /// <summary>
        /// The three keys are fresh GUID strings per instance. Each key is only ever used with one
        /// element type (categories with LibraryCategoryData, records with LibraryRecordData,
        /// chapters with LibraryChapterData), and the as-cast in GetCachedItemContainer relies on
        /// that.
        /// </summary>
        private string categoriesCacheKey;
        private string recordsCacheKey;
        private string chaptersCacheKey;
        
        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Teardown order is queue manager, then cache, then service container; the queued refresh
        /// actions use the cache and the services. Each step has its own empty catch, so one
        /// failing Dispose does not skip the rest, and the disposing flag is ignored, so the
        /// finalizer runs the same steps.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                // Free other state (managed objects).
#pragma warning disable 168, UnusedVariable
                try
                {
                    if (queueActionMgr != null)
                    {
                        queueActionMgr.Dispose();
                    }
                }
                catch { }
                try
                {
                    if (libraryCache != null)
                    {
                        libraryCache.Dispose();
                    }
                }
                catch { }
                try
                {
                    services.Dispose();
                }
                catch { }
#pragma warning restore 168, UnusedVariable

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
            else
            {
                return null;
            } 
        }

        #endregion

        #region ILibraryDataReader Members

        /// <summary>
        /// First call for id 7: GetCacheSafe creates a placeholder with Id 7 and an empty Title, so
        /// the category is loaded synchronously before returning. Later calls find a Title, return
        /// the cached object immediately and queue a low-priority refresh keyed "category_7". If
        /// the inner reader returns null or a category with an empty title, the placeholder stays
        /// unloaded and every call loads synchronously again.
        /// </summary>
        LibraryCategoryData ILibraryDataReader.GetCategory(int categoryId)
        {
            var cacheKey = this.categoriesCacheKey;
            var cachedCategories = this.GetCachedItemContainer<LibraryCategoryData>(cacheKey);
            var category = this.GetCacheSafe(cachedCategories, categoryId);
            if (string.IsNullOrEmpty(category.Title))
            {
                this.UpdateCategoryCache(category);
            }
            else
            {
                queueActionMgr.QueueAction(() =>
                    {
                        this.UpdateCategoryCache(category);
                    }, QueuedActionManager.Priorities.Low, string.Format("category_{0}", categoryId));
            }
            return category;
        }

        LibraryCategoryData[] ILibraryDataReader.GetChildCategories(int categoryId)
        {
            var cacheKey = this.categoriesCacheKey;
            var cachedCategories = this.GetCachedItemContainer<LibraryCategoryData>(cacheKey);
            var category = this.GetCacheSafe(cachedCategories, categoryId);
            // A null Children array means the children were never loaded. An empty array counts as
            // loaded and only triggers a background refresh.
            if (category.Children == null)
            {
                this.UpdateChildCategoriesCache(category);
            }
            else
            {
                queueActionMgr.QueueAction(() =>
                    {
                        this.UpdateChildCategoriesCache(category);
                    }, QueuedActionManager.Priorities.Normal, string.Format("category_{0}_child_categories", categoryId));
            }
            // Returns the array the inner reader produced, not the cached per-id objects. Those
            // are updated with the same values separately in UpdateChildCategoriesCache.
            return category.Children;
        }

        /// <summary>
        /// Same pattern as GetChildCategories, but category.Records drives the check, and the
        /// loaded records are also pushed into the records container.
        /// </summary>
        LibraryRecordData[] ILibraryDataReader.GetChildRecords(int categoryId)
        {
            var cacheKey = this.categoriesCacheKey;
            var cachedCategories = this.GetCachedItemContainer<LibraryCategoryData>(cacheKey);
            var category = this.GetCacheSafe(cachedCategories, categoryId);
            if (category.Records == null)
            {
                this.UpdateChildRecordsCache(category);
            }
            else
            {
                queueActionMgr.QueueAction(() =>
                    {
                        this.UpdateChildRecordsCache(category);
                    }, QueuedActionManager.Priorities.Normal, string.Format("category_{0}_child_records", categoryId));
            }
            return category.Records;
        }

        /// <summary>
        /// Uses the records container. A record counts as loaded once it has a non-empty Title; a
        /// refresh also copies TrackingCode.
        /// </summary>
        LibraryRecordData ILibraryDataReader.GetRecord(int recordId)
        {
            var cacheKey = this.recordsCacheKey;
            var cachedRecords = this.GetCachedItemContainer<LibraryRecordData>(cacheKey);
            var record = this.GetCacheSafe(cachedRecords, recordId);
            if (string.IsNullOrEmpty(record.Title))
            {
                this.UpdateRecordCache(record);
            }
            else
            {
                queueActionMgr.QueueAction(() =>
                    {
                        this.UpdateRecordCache(record);
                    }, QueuedActionManager.Priorities.Low, string.Format("record_{0}", recordId));
            }
            return record;
        }

        /// <summary>
        /// Child chapters are the only refresh queued at High priority. The other reads queue at
        /// Normal or Low.
        /// </summary>
        LibraryChapterData[] ILibraryDataReader.GetChildChapters(int recordId)
        {
            var cacheKey = this.recordsCacheKey;
            var cachedRecords = this.GetCachedItemContainer<LibraryRecordData>(cacheKey);
            var record = this.GetCacheSafe(cachedRecords, recordId);
            if (record.Chapters == null)
            {
                this.UpdateChildChaptersCache(record);
            }
            else
            {
                queueActionMgr.QueueAction(() =>
                    {
                        this.UpdateChildChaptersCache(record);
                    }, QueuedActionManager.Priorities.High, string.Format("record_{0}_child_chapters", recordId));
            }
            return record.Chapters;
        }

        /// <summary>
        /// Uses the chapters container. A refresh copies Checksum, FileExtension and FileStatus
        /// along with ParentId and Title.
        /// </summary>
        LibraryChapterData ILibraryDataReader.GetChapter(int chapterId)
        {
            var cacheKey = this.chaptersCacheKey;
            var cachedChapters = this.GetCachedItemContainer<LibraryChapterData>(cacheKey);
            var chapter = this.GetCacheSafe(cachedChapters, chapterId);
            if (string.IsNullOrEmpty(chapter.Title))
            {
                this.UpdateChapterCache(chapter);
            }
            else
            {
                queueActionMgr.QueueAction(() =>
                    {
                        this.UpdateChapterCache(chapter);
                    }, QueuedActionManager.Priorities.Low, string.Format("chapter_{0}", chapterId));
            }
            return chapter;
        }

        /// <summary>
        /// Not served from the cache: callers get NotSupportedException.
        /// </summary>
        int[] ILibraryDataReader.GetRecordIdsByLibraryFileStatus(LibraryFileStatus libraryFileStatus)
        {
            throw new NotSupportedException();
        }

        #endregion

        public LibraryDataReaderWithMemoryCache(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            // The list name is a new GUID and entries use a 12-hour sliding expiry. If the entry
            // under a key comes back null later, GetCachedItemContainer starts an empty container,
            // and items load again on demand.
            this.libraryCache = new ElvaRia.Upload.Components.Controller.Database.TemporaryList<object>(Guid.NewGuid().ToString())
            {
                SlidingExpiryTime = new TimeSpan(12, 0, 0),
            };
            this.categoriesCacheKey = Guid.NewGuid().ToString();
            this.recordsCacheKey = Guid.NewGuid().ToString();
            this.chaptersCacheKey = Guid.NewGuid().ToString();
            // Created last, after the cache and keys that its queued actions touch already exist.
            this.queueActionMgr = new QueuedActionManager(this);
        }

        ~LibraryDataReaderWithMemoryCache()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Swaps in a brand-new, empty TemporaryList under a new name, while the three container
        /// keys stay the same. The next read under each key creates an empty dictionary. Objects
        /// already handed out are no longer reachable from the cache and stop receiving refreshes.
        /// </summary>
        public void ClearCacheData()
        {
            if (this.libraryCache != null)
            {
                this.libraryCache.Dispose();
            }
            this.libraryCache = new ElvaRia.Upload.Components.Controller.Database.TemporaryList<object>(Guid.NewGuid().ToString())
            {
                SlidingExpiryTime = new TimeSpan(12, 0, 0),
            };
        }

        /// <summary>
        /// Gets the cached container for the given key from the data cache.
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        private Dictionary<int, T> GetCachedItemContainer<T>(string key) where T : LibraryData
        {
            // The field is read once into a local, so a concurrent ClearCacheData swapping the
            // field does not split the check and the insert across two different lists.
            var cache = this.libraryCache;
            Object cachedItemContainer;
            cachedItemContainer = cache.GetItem(key);
            // Double-checked creation. The unlocked read skips the lock in the common case, and
            // the second read inside the lock stops two threads that both saw null from each
            // storing their own dictionary, which would let one thread's entries be lost.
            if (cachedItemContainer == null)
            {
                lock (cache)
                {
                    cachedItemContainer = cache.GetItem(key);
                    if (cachedItemContainer == null)
                    {
                        cachedItemContainer = new Dictionary<int, T>();
                        cache.SetItem(key, cachedItemContainer);
                    }
                }
            }
            // Yields null if the entry under the key is not a Dictionary<int, T>. The fixed
            // key-to-type pairing keeps that from happening for entries this class stores.
            return cachedItemContainer as Dictionary<int, T>;
        }

        /// <summary>
        /// Gets the item with the given id from the cache container.
        /// </summary>
        /// <param name="cacheContainer"></param>
        /// <param name="id"></param>
        /// <returns></returns>
        private T GetCacheSafe<T>(Dictionary<int, T> cacheContainer, int id) where T : LibraryData, new()
        {
            // Never returns null. A missing id is added as a new T carrying only Id, which the
            // read methods treat as not yet loaded because its Title and child arrays are unset.
            T toReturn = default(T);
            // Other threads may add entries, so reads also take the lock.
            lock (cacheContainer)
            {
                if (cacheContainer.ContainsKey(id))
                {
                    toReturn = cacheContainer[id];
                }
                else
                {
                    // Create new if the requested item doesn't exist.
                    var newItem = new T
                    {
                        Id = id,
                    };
                    toReturn = newItem;
                    cacheContainer.Add(id, toReturn);
                }
            }
            return toReturn;
        }

        #region caching code

        /// <summary>
        /// Copies fields onto the cached instance rather than replacing the dictionary entry, so
        /// references already returned to callers stay current. Id and the Children and Records
        /// arrays are left untouched.
        /// </summary>
        private void UpdateCategoryCache(LibraryCategoryData newCategoryData, LibraryCategoryData oldCategoryData)
        {
            var parentId = newCategoryData.ParentId;
            var title = newCategoryData.Title;
            oldCategoryData.ParentId = parentId;
            oldCategoryData.Title = title;
        }

        /// <summary>
        /// Loads from the inner reader by the cached object's Id. A null result leaves the cached
        /// object as it was, so a missing category keeps its previous values (or stays a
        /// placeholder).
        /// </summary>
        private void UpdateCategoryCache(LibraryCategoryData oldCategoryData)
        {
            var categoryId = oldCategoryData.Id;
            var dataReader = this.GetService<ILibraryDataReader>();
            var newCategoryData = dataReader.GetCategory(categoryId);
            if (newCategoryData == null)
            {
                return;
            }
            this.UpdateCategoryCache(newCategoryData, oldCategoryData);
        }

        /// <summary>
        /// Also copies TrackingCode. The Chapters array is left as it was.
        /// </summary>
        private void UpdateRecordCache(LibraryRecordData newRecordData, LibraryRecordData oldRecordData)
        {
            var parentId = newRecordData.ParentId;
            var title = newRecordData.Title;
            var trackingCode = newRecordData.TrackingCode;
            oldRecordData.ParentId = parentId;
            oldRecordData.Title = title;
            oldRecordData.TrackingCode = trackingCode;
        }

        private void UpdateRecordCache(LibraryRecordData oldRecordData)
        {
            var recordId = oldRecordData.Id;
            var dataReader = this.GetService<ILibraryDataReader>();
            var newRecordData = dataReader.GetRecord(recordId);
            if (newRecordData == null)
            {
                return;
            }
            this.UpdateRecordCache(newRecordData, oldRecordData);
        }

        /// <summary>
        /// Copies all five chapter fields, including FileStatus, so a refreshed cached chapter
        /// reflects flag changes made elsewhere.
        /// </summary>
        private void UpdateChapterCache(LibraryChapterData newChapterData, LibraryChapterData oldChapterData)
        {
            var checksum = newChapterData.Checksum;
            var fileExtension = newChapterData.FileExtension;
            var fileStatus = newChapterData.FileStatus;
            var parentId = newChapterData.ParentId;
            var title = newChapterData.Title;
            oldChapterData.Checksum = checksum;
            oldChapterData.FileExtension = fileExtension;
            oldChapterData.FileStatus = fileStatus;
            oldChapterData.ParentId = parentId;
            oldChapterData.Title = title;
        }

        private void UpdateChapterCache(LibraryChapterData oldChapterData)
        {
            var chapterId = oldChapterData.Id;
            var dataReader = this.GetService<ILibraryDataReader>();
            var newChapterData = dataReader.GetChapter(chapterId);
            if (newChapterData == null)
            {
                return;
            }
            this.UpdateChapterCache(newChapterData, oldChapterData);
        }

        /// <summary>
        /// Children is replaced even when the inner reader returns null. That resets it to the
        /// never-loaded state, so the next GetChildCategories reloads synchronously.
        /// </summary>
        private void UpdateChildCategoriesCache(LibraryCategoryData categoryData)
        {
            var categoryId = categoryData.Id;
            var dataReader = this.GetService<ILibraryDataReader>();
            var newChildCategories = dataReader.GetChildCategories(categoryId);
            categoryData.Children = newChildCategories;
            // Each child is also written into its per-id cache entry. For example, after loading
            // children 3 and 4 of category 1, GetCategory(3) finds a non-empty Title and skips the
            // synchronous load.
            if (newChildCategories != null && newChildCategories.Length > 0)
            {
                var cacheKey = this.categoriesCacheKey;
                var cachedCategories = this.GetCachedItemContainer<LibraryCategoryData>(cacheKey);
                foreach (var newCategoryData in newChildCategories)
                {
                    var cat = this.GetCacheSafe(cachedCategories, newCategoryData.Id);
                    this.UpdateCategoryCache(newCategoryData, cat);
                }
            }
        }

        /// <summary>
        /// Same as UpdateChildCategoriesCache, with Records written onto the category and each
        /// child record merged into the records container.
        /// </summary>
        private void UpdateChildRecordsCache(LibraryCategoryData categoryData)
        {
            var categoryId = categoryData.Id;
            var dataReader = this.GetService<ILibraryDataReader>();
            var newChildRecords = dataReader.GetChildRecords(categoryId);
            categoryData.Records = newChildRecords;
            if (newChildRecords != null && newChildRecords.Length > 0)
            {
                var cacheKey = this.recordsCacheKey;
                var cachedRecords = this.GetCachedItemContainer<LibraryRecordData>(cacheKey);
                foreach (var newRecordData in newChildRecords)
                {
                    var rec = this.GetCacheSafe(cachedRecords, newRecordData.Id);
                    this.UpdateRecordCache(newRecordData, rec);
                }
            }
        }

        /// <summary>
        /// Same as UpdateChildCategoriesCache, with Chapters written onto the record and each child
        /// chapter merged into the chapters container.
        /// </summary>
        private void UpdateChildChaptersCache(LibraryRecordData recordData)
        {
            var recordId = recordData.Id;
            var dataReader = this.GetService<ILibraryDataReader>();
            var newChildChapters = dataReader.GetChildChapters(recordId);
            recordData.Chapters = newChildChapters;
            if (newChildChapters != null && newChildChapters.Length > 0)
            {
                var cacheKey = this.chaptersCacheKey;
                var cachedChapters = this.GetCachedItemContainer<LibraryChapterData>(cacheKey);
                foreach (var newChapterData in newChildChapters)
                {
                    var ch = this.GetCacheSafe(cachedChapters, newChapterData.Id);
                    this.UpdateChapterCache(newChapterData, ch);
                }
            }
        }

        #endregion
    }
}
