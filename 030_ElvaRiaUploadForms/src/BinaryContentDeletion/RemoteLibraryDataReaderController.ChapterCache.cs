/*
 * Caches single chapters as chapter_{id} files in the shared cache folder. A miss reads as null, a
 * validity check gates serving from cache, and saves merge newly converted data into any existing
 * entry before writing it back. Chapter files are filled by GetChapter write-backs and by the
 * record code that stores a record's chapter list.
 */
using System.IO;
using ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal partial class RemoteLibraryDataReaderController
    {
        private string GetChapterCacheFilePath(int chapterId)
        {
            // For chapterId 7 this yields "chapter_7.dat" under cacheDirPath.
            string chapterFileName = string.Format("chapter_{0}{1}", chapterId, CACHE_FILE_EXTENSION);
            return Path.Combine(cacheDirPath, chapterFileName);
        }

        private DatabaseChapterResult GetChapterResultFromCache(int chapterId)
        {
            var filePath = GetChapterCacheFilePath(chapterId);
            if (!File.Exists(filePath))
            {
                return null;
            }

            return DataManager.Load<DatabaseChapterResult>(filePath);
        }

        private void SaveChapterResultToCache(DatabaseChapterResult chapterResult)
        {
            var chapterId = chapterResult.Id;
            var filePath = GetChapterCacheFilePath(chapterId);
            DataManager.Save<DatabaseChapterResult>(chapterResult, filePath);
        }

        /// <summary>
        /// Unlike categories, a chapter also needs a positive ParentId. A chapter entry without a
        /// known parent is therefore fetched again when the cache is consulted.
        /// </summary>
        private bool IsChapterResultValid(DatabaseChapterResult chapterResult)
        {
            if (chapterResult == null)
            {
                return false;
            }

            if (chapterResult.Id <= 0)
            {
                return false;
            }

            if (chapterResult.ParentId <= 0)
            {
                return false;
            }

            if (string.IsNullOrEmpty(chapterResult.Title))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Each field is copied only when the new value is set. FileStatus and the ids must be
        /// above zero, and strings must be non-empty, so a zero status from the converter leaves
        /// the cached status unchanged.
        /// </summary>
        private void UpdateChapterResult(DatabaseChapterResult newChapterResult, DatabaseChapterResult chapterResult)
        {
            if (!string.IsNullOrEmpty(newChapterResult.Checksum))
            {
                chapterResult.Checksum = newChapterResult.Checksum;
            }

            if (!string.IsNullOrEmpty(newChapterResult.FileExtension))
            {
                chapterResult.FileExtension = newChapterResult.FileExtension;
            }

            if (newChapterResult.FileStatus > 0)
            {
                chapterResult.FileStatus = newChapterResult.FileStatus;
            }

            if (newChapterResult.Id > 0)
            {
                chapterResult.Id = newChapterResult.Id;
            }

            if (newChapterResult.ParentId > 0)
            {
                chapterResult.ParentId = newChapterResult.ParentId;
            }

            if (!string.IsNullOrEmpty(newChapterResult.Title))
            {
                chapterResult.Title = newChapterResult.Title;
            }
        }

        /// <summary>
        /// A null chapter writes nothing. With no cached entry the converted chapter is stored as
        /// is; otherwise it is merged first, and the file named by the resulting Id is overwritten.
        /// </summary>
        private void SaveLibraryChapterData(LibraryChapterData chapter, DatabaseChapterResult chapterResult)
        {
            if (chapter == null)
            {
                return;
            }

            if (chapterResult == null)
            {
                chapterResult = LibraryDataConverter.ConvertToDatabaseChapterResult(chapter);
            }
            else
            {
                var newChapterResult = LibraryDataConverter.ConvertToDatabaseChapterResult(chapter);
                UpdateChapterResult(newChapterResult, chapterResult);
            }
            SaveChapterResultToCache(chapterResult);
        }
    }
}
