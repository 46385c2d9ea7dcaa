/*
 * Caches category data in the temp cache folder, one DataContract file per category id. Read
 * misses return null and the validity checks decide whether a cached entry may answer a request.
 * The save methods convert fetched library data and merge it into any existing cached entry before
 * writing it back. The child-list savers first store the parent's list, then fan out so that each
 * child category or record gets its own file through the same merge path. The controller calls
 * these savers from queued actions after a fetch.
 */
using System.IO;
using ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal partial class RemoteLibraryDataReaderController
    {
        private string GetCategoryCacheFilePath(int categoryId)
        {
            // For categoryId 42 with CACHE_FILE_EXTENSION ".dat" this yields "category_42.dat"
            // inside cacheDirPath.
            string categoryFileName = string.Format("category_{0}{1}", categoryId, CACHE_FILE_EXTENSION);
            return Path.Combine(cacheDirPath, categoryFileName);
        }

        private DatabaseCategoryResult GetCategoryResultFromCache(int categoryId)
        {
            var filePath = GetCategoryCacheFilePath(categoryId);
            // A missing file means a cache miss and returns null. An existing but unreadable file
            // makes DataManager.Load throw, which every caller shown here catches.
            if (!File.Exists(filePath))
            {
                return null;
            }

            return DataManager.Load<DatabaseCategoryResult>(filePath);
        }

        private void SaveCategoryResultToCache(DatabaseCategoryResult categoryResult)
        {
            var categoryId = categoryResult.Id;
            var filePath = GetCategoryCacheFilePath(categoryId);
            DataManager.Save<DatabaseCategoryResult>(categoryResult, filePath);
        }

        /// <summary>
        /// Used where a single category must be served from cache. It needs a positive Id and a
        /// non-empty Title, so an entry that holds child lists but no Title fails and is fetched
        /// again.
        /// </summary>
        private bool IsCategoryResultValid(DatabaseCategoryResult categoryResult)
        {
            if (categoryResult == null)
            {
                return false;
            }

            if (categoryResult.Id <= 0)
            {
                return false;
            }

            if (string.IsNullOrEmpty(categoryResult.Title))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Only null-ness is checked, so an empty ChildCategories array counts as valid and a
        /// category known to have no children is answered from cache.
        /// </summary>
        private bool IsCategoryResultChildCategoriesValid(DatabaseCategoryResult categoryResult)
        {
            if (categoryResult == null)
            {
                return false;
            }

            if (categoryResult.ChildCategories == null)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// As with child categories, an empty ChildRecords array still passes; only a list that was
        /// never stored fails.
        /// </summary>
        private bool IsCategoryResultChildRecordsValid(DatabaseCategoryResult categoryResult)
        {
            if (categoryResult == null)
            {
                return false;
            }

            if (categoryResult.ChildRecords == null)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Merges field by field: a new value replaces the cached one only when it is set (non-null
        /// list, positive id, non-empty title). A partial update therefore never blanks cached
        /// data. For example, cached Title "A" with new Title null keeps "A".
        /// </summary>
        private void UpdateCategoryResult(DatabaseCategoryResult newCategoryResult, DatabaseCategoryResult categoryResult)
        {
            if (newCategoryResult == null)
            {
                return;
            }

            if (newCategoryResult.ChildCategories != null)
            {
                categoryResult.ChildCategories = newCategoryResult.ChildCategories;
            }

            if (newCategoryResult.ChildRecords != null)
            {
                categoryResult.ChildRecords = newCategoryResult.ChildRecords;
            }

            if (newCategoryResult.Id > 0)
            {
                categoryResult.Id = newCategoryResult.Id;
            }

            if (newCategoryResult.ParentId > 0)
            {
                categoryResult.ParentId = newCategoryResult.ParentId;
            }

            if (!string.IsNullOrEmpty(newCategoryResult.Title))
            {
                categoryResult.Title = newCategoryResult.Title;
            }

        }

        /// <summary>
        /// A null category writes nothing. Otherwise the converted category becomes the entry when
        /// nothing was cached, or is merged into the cached entry. Either way the result is written
        /// to category_{Id}.
        /// </summary>
        private void SaveLibraryCategoryData(LibraryCategoryData category, DatabaseCategoryResult categoryResult)
        {
            if (category == null)
            {
                return;
            }

            if (categoryResult == null)
            {
                categoryResult = LibraryDataConverter.ConvertToDatabaseCategoryResult(category);
            }
            else
            {
                var newCategoryResult = LibraryDataConverter.ConvertToDatabaseCategoryResult(category);
                UpdateCategoryResult(newCategoryResult, categoryResult);
            }
            SaveCategoryResultToCache(categoryResult);
        }

        private void SaveLibraryCategoryDataChildCategories(LibraryCategoryData[] childCategories, int categoryId, DatabaseCategoryResult categoryResult)
        {
            if (childCategories == null)
            {
                return;
            }

            var childCategoryResults = LibraryDataConverter.ConvertToDatabaseCategoryResultArray(childCategories);
            // With no cached parent entry, a new one is built from a LibraryCategoryData that has
            // only categoryId set, so the child list has an entry to be stored in.
            if (categoryResult == null)
            {
                var category = new LibraryCategoryData();
                category.Id = categoryId;
                categoryResult = LibraryDataConverter.ConvertToDatabaseCategoryResult(category);
            }
            // The whole child list is replaced rather than merged, so the file mirrors the latest
            // fetched list.
            categoryResult.ChildCategories = childCategoryResults;
            SaveCategoryResultToCache(categoryResult);

            // Each child category is also written to its own file, so later GetCategory calls for
            // it can hit the cache. A failed read of a child's file is swallowed and treated as a
            // miss, and that file is then overwritten with the fetched data.
            foreach (var childCategory in childCategories)
            {
                DatabaseCategoryResult childCategoryResult = null;
                try
                {
                    childCategoryResult = GetCategoryResultFromCache(childCategory.Id);
                }
                catch
                {
                }

                SaveLibraryCategoryData(childCategory, childCategoryResult);
            }
        }

        private void SaveLibraryCategoryDataChildRecords(LibraryRecordData[] records, int categoryId, DatabaseCategoryResult categoryResult)
        {
            if (records == null)
            {
                return;
            }

            // Same flow as child categories, but the items are records. Their own files are
            // written through SaveLibraryRecordData in the record cache part.
            var recordResults = LibraryDataConverter.ConvertToDatabaseResultResultArray(records);
            if (categoryResult == null)
            {
                var category = new LibraryCategoryData();
                category.Id = categoryId;
                categoryResult = LibraryDataConverter.ConvertToDatabaseCategoryResult(category);
            }
            // Replaces the stored record list wholesale; records dropped remotely disappear from
            // this list but their own record files stay.
            categoryResult.ChildRecords = recordResults;
            SaveCategoryResultToCache(categoryResult);

            // A corrupt or unreadable record file yields null here, so SaveLibraryRecordData
            // writes a fresh entry instead of merging.
            foreach (var record in records)
            {
                DatabaseRecordResult recordResult = null;
                try
                {
                    recordResult = GetRecordResultFromCache(record.Id);
                }
                catch
                {
                }

                SaveLibraryRecordData(record, recordResult);
            }
        }
    }
}
