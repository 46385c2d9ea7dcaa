/*
 * Caches records, including their chapter lists, as record_{id} files in the shared cache folder.
 * Reads return null on a miss and validity checks decide whether an entry may answer a request.
 * Saves merge newly converted data into an existing entry, and the chapter-list saver also writes
 * each chapter's own file through the chapter cache methods.
 */
using System.IO;
using ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal partial class RemoteLibraryDataReaderController
    {
        private string GetRecordCacheFilePath(int recordId)
        {
            // For recordId 12 this yields "record_12.dat" under cacheDirPath.
            string recordFileName = string.Format("record_{0}{1}", recordId, CACHE_FILE_EXTENSION);
            return Path.Combine(cacheDirPath, recordFileName);
        }

        private DatabaseRecordResult GetRecordResultFromCache(int recordId)
        {
            var filePath = GetRecordCacheFilePath(recordId);
            if (!File.Exists(filePath))
            {
                return null;
            }

            return DataManager.Load<DatabaseRecordResult>(filePath);
        }

        private void SaveRecordResultToCache(DatabaseRecordResult recordResult)
        {
            var recordId = recordResult.Id;
            var filePath = GetRecordCacheFilePath(recordId);
            DataManager.Save<DatabaseRecordResult>(recordResult, filePath);
        }

        /// <summary>
        /// A record served from cache needs a positive Id and ParentId and a non-empty Title;
        /// otherwise callers fall through to the remote reader.
        /// </summary>
        private bool IsRecordResultValid(DatabaseRecordResult recordResult)
        {
            if (recordResult == null)
            {
                return false;
            }

            if (recordResult.Id <= 0)
            {
                return false;
            }

            if (recordResult.ParentId <= 0)
            {
                return false;
            }

            if (string.IsNullOrEmpty(recordResult.Title))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Unlike the category child checks, an empty Chapters array is rejected as well. A record
        /// cached with zero chapters is never served from cache when UseCacheWhenPossible is set,
        /// and in cache-only mode the caller returns an empty array anyway.
        /// </summary>
        private bool IsRecordResultChildChaptersValid(DatabaseRecordResult recordResult)
        {
            if (recordResult == null)
            {
                return false;
            }

            if (recordResult.Chapters == null)
            {
                return false;
            }

            if (recordResult.Chapters.Length == 0)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Merges only set values: a non-null Chapters list, positive Id, ObjectType and ParentId,
        /// and non-empty Title and TrackingCode. Cached fields survive a conversion that leaves
        /// them empty.
        /// </summary>
        private void UpdateRecordResult(DatabaseRecordResult newRecordResult, DatabaseRecordResult recordResult)
        {
            if (newRecordResult.Chapters != null)
            {
                recordResult.Chapters = newRecordResult.Chapters;
            }

            if (newRecordResult.Id > 0)
            {
                recordResult.Id = newRecordResult.Id;
            }

            if (newRecordResult.ObjectType > 0)
            {
                recordResult.ObjectType = newRecordResult.ObjectType;
            }

            if (newRecordResult.ParentId > 0)
            {
                recordResult.ParentId = newRecordResult.ParentId;
            }

            if (!string.IsNullOrEmpty(newRecordResult.Title))
            {
                recordResult.Title = newRecordResult.Title;
            }

            if (!string.IsNullOrEmpty(newRecordResult.TrackingCode))
            {
                recordResult.TrackingCode = newRecordResult.TrackingCode;
            }
        }

        /// <summary>
        /// A null record writes nothing. Otherwise the converted record is stored new or merged
        /// into the cached one, then written to record_{Id}.
        /// </summary>
        private void SaveLibraryRecordData(LibraryRecordData record, DatabaseRecordResult recordResult)
        {
            if (record == null)
            {
                return;
            }

            if (recordResult == null)
            {
                recordResult = LibraryDataConverter.ConvertToDatabaseRecordResult(record);
            }
            else
            {
                var newRecordResult = LibraryDataConverter.ConvertToDatabaseRecordResult(record);
                UpdateRecordResult(newRecordResult, recordResult);
            }
            SaveRecordResultToCache(recordResult);
        }

        private void SaveLibraryRecordDataChildChapters(LibraryChapterData[] chapters, int recordId, DatabaseRecordResult recordResult)
        {
            if (chapters == null)
            {
                return;
            }

            var chapterResults = LibraryDataConverter.ConvertToDatabaseChapterResultArray(chapters);
            // Without a cached record, a new entry is converted from a LibraryRecordData that has
            // only recordId set, so the chapter list can still be stored.
            if (recordResult == null)
            {
                var record = new LibraryRecordData();
                record.Id = recordId;
                recordResult = LibraryDataConverter.ConvertToDatabaseRecordResult(record);
            }
            // The chapter list is replaced as a whole and saved before any chapter file is
            // written.
            recordResult.Chapters = chapterResults;
            SaveRecordResultToCache(recordResult);

            // Each chapter also gets its own file. A failed read of an existing chapter file is
            // treated as a miss, so that chapter is written fresh rather than merged.
            foreach (var chapter in chapters)
            {
                DatabaseChapterResult chapterResult = null;
                try
                {
                    chapterResult = GetChapterResultFromCache(chapter.Id);
                }
                catch
                {

                }

                SaveLibraryChapterData(chapter, chapterResult);
            }
        }
    }
}
