/*
 * Keeps a per-record deletion report (a record result holding chapter results, each holding file
 * status results) and serves it through ILibraryContentDeletionReporter. Each getter looks first
 * in the in-memory cache, then in a JSON file under the binary directory, and otherwise builds a
 * fresh result from the passed library data, adding any missing chapter or file status entry on
 * the way. Calls for the same record id are serialized: the shared dataAccessToken guards only the
 * lookup of that record's own token, which is then held for the whole read or write. Most changes
 * go to the cache; the ItemDisposing handler and GetFileStatusResult write the record to its file,
 * whose path is built from BinaryDirPath.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Json;

using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;

namespace ElvaRia.Library.Components.Host.Controllers.LibraryBinaryDeletion
{
    partial class LibraryBinaryContentDeletionReportController
    {
        /// <summary>
        /// The stored path ends in exactly one directory separator, because TrimEnd strips all
        /// trailing ones before one is appended: with '\' as separator, "D:\lib" and "D:\lib\\"
        /// both become "D:\lib\". Null or empty throws ArgumentException.
        /// </summary>
        public string BinaryDirPath {
            get { return binaryDirPath; }
            set {
                if (string.IsNullOrEmpty (value))
                    throw new ArgumentException ("Binary directory path cannot be empty.");
                // The comparison uses the raw value, so "D:\lib" against a stored "D:\lib\" still
                // reassigns, to the same normalized path.
                if (binaryDirPath != value)
                    binaryDirPath = value.TrimEnd (Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            }
        }
    }
    
    partial class LibraryBinaryContentDeletionReportController	// ILibraryContentDeletionReporter
    {
        /// <summary>
        /// Returns the cached or stored report for the record, or a new one when neither can be
        /// read, after refreshing its title from record. Only a null record or an id of 0 or less
        /// throws; load and cache errors are swallowed.
        /// </summary>
        LibraryContentDeletionRecordResult ILibraryContentDeletionReporter.GetRecordResult (LibraryRecordData record)
        {
            if (record == null)
                throw new ArgumentException ("LibraryRecordData cannot be null.");
            int recordId = record.Id;
            if (recordId <= 0)
                throw new ArgumentException ("Record ID must be greater than 0.");
            
            // Two-step locking: dataAccessToken is held just while the per-record token is fetched
            // or created and is returned before that token is acquired, so the rest of the call
            // holds only the record's own token.
            LibraryBinaryContentDeletionReportController.AccessToken accessToken = null;
            ThreadSafeAccessor.AcquireAccess (ref dataAccessToken);
            try {
                accessToken = GetAccessToken (recordId);
            } finally {
                ThreadSafeAccessor.ReturnAccess (ref dataAccessToken);
            }
            ThreadSafeAccessor.AcquireAccess (ref accessToken.token);
            try {
                var recordResult = (LibraryContentDeletionRecordResult)null;
                // A cache error is swallowed and treated like a cache miss, so the file is tried
                // next.
                try {
                    recordResult = LoadRecordResultFromCache (recordId);
                } catch {
                }
                var shouldCacheUpdate = false;
                if (recordResult == null) {
                    // A result read from the file is put back into the cache below. A missing file
                    // gives null, and a read or parse error is swallowed; both lead to a fresh
                    // result.
                    try {
                        recordResult = LoadRecordResultFromStorage (recordId);
                        shouldCacheUpdate = true;
                    } catch {
                    }
                }
                if (recordResult == null) {
                    recordResult = CreateNewRecordResult (record);
                    shouldCacheUpdate = true;
                }
                // A non-empty title that differs from the stored one replaces it and forces a
                // cache write.
                if (UpdateRecordResult (record, recordResult))
                    shouldCacheUpdate = true;
                // A cache write error is ignored; the result is still returned to the caller.
                if (shouldCacheUpdate) {
                    try {
                        SaveRecordResultToCache (recordResult);
                    } catch {
                    }
                }
                return recordResult;
            } finally {
                ThreadSafeAccessor.ReturnAccess (ref accessToken.token);
            }
        }

        /// <summary>
        /// Replaces the cached result for recordResult.Id under that record's token; the file is
        /// not written here. Unlike in the getters, errors from the cache reach the caller.
        /// </summary>
        void ILibraryContentDeletionReporter.SetRecordResult (LibraryContentDeletionRecordResult recordResult)
        {
            if (recordResult == null)
                throw new ArgumentException ("Record result must be not null.");
            int recordId = recordResult.Id;
            if (recordId <= 0)
                throw new ArgumentException ("Record ID must be greater than 0.");
            
            LibraryBinaryContentDeletionReportController.AccessToken accessToken = null;
            ThreadSafeAccessor.AcquireAccess (ref dataAccessToken);
            try {
                accessToken = GetAccessToken (recordId);
            } finally {
                ThreadSafeAccessor.ReturnAccess (ref dataAccessToken);
            }
            ThreadSafeAccessor.AcquireAccess (ref accessToken.token);
            try {
                SaveRecordResultToCache (recordResult);
            } finally {
                ThreadSafeAccessor.ReturnAccess (ref accessToken.token);
            }
        }

        /// <summary>
        /// Deletes both the cached and the stored report for each id in turn; a null or empty array
        /// does nothing. Each id takes and returns its own token before the next, so one record is
        /// locked at a time.
        /// </summary>
        void ILibraryContentDeletionReporter.RemoveRecordResults (int[] recordIds)
        {
            if (recordIds == null || recordIds.Length <= 0)
                return;
            foreach (var recordId in recordIds) {
                var accessToken = (AccessToken)null;
                ThreadSafeAccessor.AcquireAccess (ref dataAccessToken);
                try {
                    accessToken = GetAccessToken (recordId);
                } finally {
                    ThreadSafeAccessor.ReturnAccess (ref dataAccessToken);
                }
                ThreadSafeAccessor.AcquireAccess (ref accessToken.token);
                try {
                    // The two removals are tried independently, so a cache error still lets the
                    // file be deleted, and neither error reaches the caller.
                    try {
                        RemoveRecordResultFromCache (recordId);
                    } catch {
                    }
                    try {
                        RemoveRecordResultFromStorage (recordId);
                    } catch {
                    }
                } finally {
                    ThreadSafeAccessor.ReturnAccess (ref accessToken.token);
                }
            }
        }

        /// <summary>
        /// The record id comes from chapter.ParentId, not from record; record is only used to build
        /// a new record result or refresh its title. A chapter missing from the report is created
        /// from chapter and appended, and the record is then re-cached.
        /// </summary>
        LibraryContentDeletionChapterResult ILibraryContentDeletionReporter.GetChapterResult (LibraryRecordData record, LibraryChapterData chapter)
        {
            if (chapter == null)
                throw new ArgumentException ("LibraryChapterData cannot be null.");
            int chapterId = chapter.Id;
            if (chapterId <= 0)
                throw new ArgumentException ("Chapter ID must be greater than 0.");
            int recordId = chapter.ParentId;
            if (recordId <= 0)
                throw new ArgumentException ("Record ID must be greater than 0.");
            
            LibraryBinaryContentDeletionReportController.AccessToken accessToken = null;
            ThreadSafeAccessor.AcquireAccess (ref dataAccessToken);
            try {
                accessToken = GetAccessToken (recordId);
            } finally {
                ThreadSafeAccessor.ReturnAccess (ref dataAccessToken);
            }
            ThreadSafeAccessor.AcquireAccess (ref accessToken.token);
            try {
                var shouldCacheUpdate = false;
                var recordResult = (LibraryContentDeletionRecordResult)null;
                try {
                    recordResult = LoadRecordResultFromCache (recordId);
                } catch {
                }
                if (recordResult == null) {
                    try {
                        recordResult = LoadRecordResultFromStorage (recordId);
                        shouldCacheUpdate = true;
                    } catch {
                    }
                }
                if (recordResult == null) {
                    recordResult = CreateNewRecordResult (record);
                    shouldCacheUpdate = true;
                }
                // Chapters are matched by Id; the first match wins.
                var chapterResult = GetChapterResult (recordResult, chapterId);
                if (chapterResult == null) {
                    chapterResult = CreateNewChapterResult (chapter);
                    AddChapterResult (chapterResult, recordResult);
                    shouldCacheUpdate = true;
                }
                if (UpdateRecordResult (record, recordResult))
                    shouldCacheUpdate = true;
                if (shouldCacheUpdate) {
                    try {
                        SaveRecordResultToCache (recordResult);
                    } catch {
                    }
                }
                return chapterResult;
            } finally {
                ThreadSafeAccessor.ReturnAccess (ref accessToken.token);
            }
        }

        /// <summary>
        /// Replaces the chapter with the same id by removing it and appending chapterResult, then
        /// re-caches the record. Example: chapters with ids 3, 5, 7 and a new result for 5 end up
        /// ordered 3, 7, 5.
        /// </summary>
        void ILibraryContentDeletionReporter.SetChapterResult (LibraryContentDeletionRecordResult recordResult, LibraryContentDeletionChapterResult chapterResult)
        {
            if (chapterResult == null)
                throw new ArgumentException ("Chapter result must be not null.");
            int chapterId = chapterResult.Id;
            if (chapterId <= 0)
                throw new ArgumentException ("Chapter ID must be greater than 0.");
            int recordId = recordResult.Id;
            if (recordId <= 0)
                throw new ArgumentException ("Record ID must be greater than 0.");
            LibraryBinaryContentDeletionReportController.AccessToken accessToken = null;
            ThreadSafeAccessor.AcquireAccess (ref dataAccessToken);
            try {
                accessToken = GetAccessToken (recordId);
            } finally {
                ThreadSafeAccessor.ReturnAccess (ref dataAccessToken);
            }
            ThreadSafeAccessor.AcquireAccess (ref accessToken.token);
            try {
                RemoveChapterResult (chapterId, recordResult);
                AddChapterResult (chapterResult, recordResult);
                SaveRecordResultToCache (recordResult);
            } finally {
                ThreadSafeAccessor.ReturnAccess (ref accessToken.token);
            }
        }

        /// <summary>
        /// Like GetChapterResult, but goes one level deeper: within the chapter, the entry whose
        /// expected status equals fileStatus is returned, or created and appended if missing. Here
        /// the record id comes from record.Id, and any change is written straight to the JSON file
        /// rather than to the cache.
        /// </summary>
        LibraryContentDeletionFileStatusResult ILibraryContentDeletionReporter.GetFileStatusResult (LibraryRecordData record, LibraryChapterData chapter, LibraryFileStatus fileStatus)
        {
            if (record == null)
                throw new ArgumentException ("LibraryRecordData cannot be null.");
            if (chapter == null)
                throw new ArgumentException ("LibraryChapterData cannot be null.");
            int chapterId = chapter.Id;
            if (chapterId <= 0)
                throw new ArgumentException ("Chapter ID must be greater than 0.");
            int recordId = record.Id;
            if (recordId <= 0)
                throw new ArgumentException ("Record ID must be greater than 0.");
            
            LibraryBinaryContentDeletionReportController.AccessToken accessToken = null;
            ThreadSafeAccessor.AcquireAccess (ref dataAccessToken);
            try {
                accessToken = GetAccessToken (recordId);
            } finally {
                ThreadSafeAccessor.ReturnAccess (ref dataAccessToken);
            }
            ThreadSafeAccessor.AcquireAccess (ref accessToken.token);
            try {
                var shouldCacheUpdate = false;
                var recordResult = (LibraryContentDeletionRecordResult)null;
                try {
                    recordResult = LoadRecordResultFromCache (recordId);
                } catch {
                }
                if (recordResult == null) {
                    try {
                        recordResult = LoadRecordResultFromStorage (recordId);
                        shouldCacheUpdate = true;
                    } catch {
                    }
                }
                if (recordResult == null) {
                    recordResult = CreateNewRecordResult (record);
                    shouldCacheUpdate = true;
                }
                var chapterResult = GetChapterResult (recordResult, chapterId);
                if (chapterResult == null) {
                    chapterResult = CreateNewChapterResult (chapter);
                    AddChapterResult (chapterResult, recordResult);
                    shouldCacheUpdate = true;
                }
                // Entries are keyed by ExpectingFileStatus; a new one carries only the chapter id
                // and that status.
                var fileStatusResult = GetFileStatusResult (chapterResult, fileStatus);
                if (fileStatusResult == null) {
                    fileStatusResult = CreateNewFileStatusResult (chapterId, fileStatus);
                    AddFileStatusResult (fileStatusResult, chapterResult);
                    shouldCacheUpdate = true;
                }
                if (shouldCacheUpdate) {
                    try {
                        // A storage error is swallowed, so the returned entry may then exist only
                        // in memory.
                        SaveRecordResultToStorage (recordResult);
                    } catch {
                    }
                }
                return fileStatusResult;
            } finally {
                ThreadSafeAccessor.ReturnAccess (ref accessToken.token);
            }
        }

        /// <summary>
        /// Replaces the entry in chapterResult whose ExpectingFileStatus matches
        /// fileStatusResult's, appending the new one, and re-caches recordResult. The change
        /// reaches the cached report only when chapterResult is one of the chapters held by
        /// recordResult.
        /// </summary>
        void ILibraryContentDeletionReporter.SetFileStatusResult (LibraryContentDeletionRecordResult recordResult, LibraryContentDeletionChapterResult chapterResult, LibraryContentDeletionFileStatusResult fileStatusResult)
        {
            if (recordResult == null)
                throw new ArgumentException ("recordResult cannot be null.");
            if (chapterResult == null)
                throw new ArgumentException ("chapterResult cannot be null.");
            if (fileStatusResult == null)
                throw new ArgumentException ("fileStatusResult cannot be null.");
            int chapterId = fileStatusResult.ChapterId;
            int recordId = recordResult.Id;
            if (recordId <= 0)
                throw new ArgumentException ("Record ID must be greater than 0.");
            
            LibraryBinaryContentDeletionReportController.AccessToken accessToken = null;
            ThreadSafeAccessor.AcquireAccess (ref dataAccessToken);
            try {
                accessToken = GetAccessToken (recordId);
            } finally {
                ThreadSafeAccessor.ReturnAccess (ref dataAccessToken);
            }
            ThreadSafeAccessor.AcquireAccess (ref accessToken.token);
            try {
                var fileStatus = fileStatusResult.ExpectingFileStatus;
                RemoveFileStatusResult (fileStatus, chapterResult);
                AddFileStatusResult (fileStatusResult, chapterResult);
                SaveRecordResultToCache (recordResult);
            } finally {
                ThreadSafeAccessor.ReturnAccess (ref accessToken.token);
            }
        }
    }
    
    partial class LibraryBinaryContentDeletionReportController	// Private
    {
        /// <summary>
        /// Must run while dataAccessToken is held, because the Dictionary is shared by all callers
        /// and is not safe for concurrent writes. The first call for an id creates its token with
        /// value 0; later calls return that same object. This method only adds entries.
        /// </summary>
        private AccessToken GetAccessToken (int recordId)
        {
            var accessToken = (AccessToken)null;
            var dict = dataAccessTokens;
            if (!dict.ContainsKey (recordId)) {
                accessToken = new AccessToken () { token = 0 };
                dict.Add (recordId, accessToken);
            } else
                accessToken = dict [recordId];
            return accessToken;
        }
        
        private int GetRecordId (LibraryContentDeletionRecordResult recordResult)
        {
            return recordResult.Id;
        }
            
        /// <summary>
        /// Builds the report path and creates its directory on demand. Example: BinaryDirPath
        /// "D:\lib\" and id 42 give "D:\lib\Temp\ServiceIPC\BinaryDeletion\Report\42.json".
        /// </summary>
        private string GetRecordFilePath (int recordId)
        {
            string[] paths = new string[] {
                binaryDirPath, REPORT_DIR_NAME
            };
            string parentDir = Path.Combine (paths);
            if (!Directory.Exists (parentDir))
                Directory.CreateDirectory (parentDir);
            string[] parameters = new string[] {
                recordId.ToString (),
                REPORT_FILE_EXTENSION
            };
            string fileName = string.Format ("{0}{1}", parameters);
            return Path.Combine (parentDir, fileName);
        }
        
        /// <summary>
        /// The cache key is the decimal id, e.g. 42 gives "42".
        /// </summary>
        private string GetRecordResultKey (int recordId)
        {
            return recordId.ToString ();
        }
    
        /// <summary>
        /// Returns true only when it changed recordResult. Null inputs and an empty incoming title
        /// leave the result as it is.
        /// </summary>
        private bool UpdateRecordResult (LibraryRecordData record, LibraryContentDeletionRecordResult recordResult)
        {
            if (record == null || recordResult == null)
                return false;
            if (!string.IsNullOrEmpty (record.Title) && recordResult.Title != record.Title) {
                recordResult.Title = record.Title;
                return true;
            }
            return false;
        }
        
        private LibraryContentDeletionRecordResult LoadRecordResultFromCache (int recordId)
        {
            var key = GetRecordResultKey (recordId);
            // Callers treat a null result or an exception from here as a cache miss.
            return cachedRecordResults.GetItem (key);
        }
        
        private void RemoveRecordResultFromCache (int recordId)
        {
            var key = GetRecordResultKey (recordId);
            cachedRecordResults.RemoveItem (key);
        }
    
        /// <summary>
        /// Returns null when no file exists for the id. A file that fails to deserialize throws to
        /// the caller.
        /// </summary>
        private LibraryContentDeletionRecordResult LoadRecordResultFromStorage (int recordId)
        {
            var binaryFilePath = GetRecordFilePath (recordId);
            if (File.Exists (binaryFilePath)) {
                return LoadResultFromFile<LibraryContentDeletionRecordResult> (binaryFilePath);
            }
            return null;
        }
        
        private void RemoveRecordResultFromStorage (int recordId)
        {
            var binaryFilePath = GetRecordFilePath (recordId);
            if (File.Exists (binaryFilePath)) {
                File.Delete (binaryFilePath);
            }
        }
    
        /// <summary>
        /// Keyed by the result's own Id, so recordResult.Id decides which record's cache entry is
        /// written.
        /// </summary>
        private void SaveRecordResultToCache (LibraryContentDeletionRecordResult recordResult)
        {
            int recordId = recordResult.Id;
            string key = GetRecordResultKey (recordId);
            cachedRecordResults.SetItem (key, recordResult);
        }
        
        /// <summary>
        /// Overwrites any existing file for this id, since SaveResultToFile opens it with
        /// FileMode.Create.
        /// </summary>
        private void SaveRecordResultToStorage (LibraryContentDeletionRecordResult recordResult)
        {
            int recordId = recordResult.Id;
            object result = recordResult;
            string filePath = GetRecordFilePath (recordId);
            SaveResultToFile<LibraryContentDeletionRecordResult> (result, filePath);
        }
        
        /// <summary>
        /// record must not be null here. The new result has no chapters yet; AddChapterResult
        /// appends them.
        /// </summary>
        private LibraryContentDeletionRecordResult CreateNewRecordResult (LibraryRecordData record)
        {
            var recordId = record.Id;
            var recordTitle = record.Title;
            var newRecord = new LibraryContentDeletionRecordResult ();
            newRecord.Id = recordId;
            newRecord.Title = recordTitle;
            return newRecord;
        }
    
        /// <summary>
        /// A null or empty Chapters array gives null, the same as no match.
        /// </summary>
        private LibraryContentDeletionChapterResult GetChapterResult (LibraryContentDeletionRecordResult recordResult, int chapterId)
        {
            if (recordResult.Chapters != null && recordResult.Chapters.Length > 0) {
                return recordResult.Chapters.FirstOrDefault (c => c.Id == chapterId);
            }
            return null;
        }
        
        private LibraryContentDeletionFileStatusResult GetFileStatusResult (LibraryContentDeletionChapterResult chapterResult, LibraryFileStatus fileStatus)
        {
            if (chapterResult.FileStatusResults != null && chapterResult.FileStatusResults.Length > 0) {
                return chapterResult.FileStatusResults.FirstOrDefault (c => c.ExpectingFileStatus == fileStatus);
            }
            return null;
        }

        /// <summary>
        /// Copies the id, title and file status from the library chapter; file status entries are
        /// added separately through AddFileStatusResult.
        /// </summary>
        private LibraryContentDeletionChapterResult CreateNewChapterResult (LibraryChapterData chapter)
        {
            var chapterId = chapter.Id;
            var chapterTitle = chapter.Title;
            var chapterFileStatus = chapter.FileStatus;
            var newChapter = new LibraryContentDeletionChapterResult ();
            newChapter.Id = chapterId;
            newChapter.Title = chapterTitle;
            newChapter.FileStatus = chapterFileStatus;
            return newChapter;
        }
        
        /// <summary>
        /// Arrays are rebuilt, not grown. A null or empty Chapters becomes a one-element array;
        /// otherwise a new array with chapterResult at the end replaces the old one. No duplicate
        /// check is made, so SetChapterResult removes a same-id chapter first.
        /// </summary>
        private void AddChapterResult (LibraryContentDeletionChapterResult chapterResult, LibraryContentDeletionRecordResult recordResult)
        {
            if (recordResult.Chapters == null || recordResult.Chapters.Length <= 0)
                recordResult.Chapters = new LibraryContentDeletionChapterResult[] { chapterResult };
            else {
                var chapterList = recordResult.Chapters.ToList ();
                chapterList.Add (chapterResult);
                recordResult.Chapters = chapterList.ToArray ();
            }
        }
        
        /// <summary>
        /// Removes only the first chapter with that id. An absent id or an empty array leaves
        /// Chapters untouched.
        /// </summary>
        private void RemoveChapterResult (int chapterId, LibraryContentDeletionRecordResult recordResult)
        {
            if (recordResult.Chapters == null || recordResult.Chapters.Length <= 0)
                return;
            
            var chapterResult = recordResult.Chapters.FirstOrDefault (c => c.Id == chapterId);
            if (chapterResult != null) {
                var chapterList = recordResult.Chapters.ToList ();
                chapterList.Remove (chapterResult);
                recordResult.Chapters = chapterList.ToArray ();
            }
        }
        
        private LibraryContentDeletionFileStatusResult CreateNewFileStatusResult (int chapterId, LibraryFileStatus fileStatus)
        {
            var newFileStatus = new LibraryContentDeletionFileStatusResult ();
            newFileStatus.ChapterId = chapterId;
            newFileStatus.ExpectingFileStatus = fileStatus;
            return newFileStatus;
        }
        
        /// <summary>
        /// Same rebuild-and-append pattern as AddChapterResult, applied to the chapter's file
        /// status entries.
        /// </summary>
        private void AddFileStatusResult (LibraryContentDeletionFileStatusResult fileStatusResult, LibraryContentDeletionChapterResult chapterResult)
        {
            if (chapterResult.FileStatusResults == null || chapterResult.FileStatusResults.Length <= 0)
                chapterResult.FileStatusResults = new LibraryContentDeletionFileStatusResult[] { fileStatusResult };
            else {
                var statusList = chapterResult.FileStatusResults.ToList ();
                statusList.Add (fileStatusResult);
                chapterResult.FileStatusResults = statusList.ToArray ();
            }
        }
        
        /// <summary>
        /// Removes the first entry whose ExpectingFileStatus equals fileStatus. An absent status or
        /// an empty array changes nothing.
        /// </summary>
        private void RemoveFileStatusResult (LibraryFileStatus fileStatus, LibraryContentDeletionChapterResult chapterResult)
        {
            if (chapterResult.FileStatusResults == null || chapterResult.FileStatusResults.Length <= 0)
                return;
            
            var fileStatusResult = chapterResult.FileStatusResults.FirstOrDefault (s => s.ExpectingFileStatus == fileStatus);
            if (fileStatusResult != null) {
                var statusList = chapterResult.FileStatusResults.ToList ();
                statusList.Remove (fileStatusResult);
                chapterResult.FileStatusResults = statusList.ToArray ();
            }
        }
        
        /// <summary>
        /// FileMode.Create truncates an existing file, and FileShare.None keeps other handles from
        /// opening it during the write. The serializer is built for T, so result is written as a T.
        /// </summary>
        private void SaveResultToFile<T> (object result, string filePath)
        {
            var resultType = typeof (T);
            var serializer = new DataContractJsonSerializer (resultType);
            using (var fileStream = new FileStream (filePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
                serializer.WriteObject (fileStream, result);
        }
        
        /// <summary>
        /// FileShare.ReadWrite lets this read open the file while other handles have it open for
        /// reading or writing.
        /// </summary>
        private T LoadResultFromFile<T> (string filePath)
        {
            var resultType = typeof (T);
            var serializer = new DataContractJsonSerializer (resultType);
            using (var fileStream = new FileStream (filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)) {
                var result = serializer.ReadObject (fileStream);
                return (T)result;
            }
        }
        
        /// <summary>
        /// Handles the cache's ItemDisposing event by writing the record to its JSON file. The
        /// per-record token is requested with a second argument of 0, and the outcome is kept in
        /// tokenAcquired so access is returned only if it was obtained. The write is attempted
        /// either way and its errors are swallowed.
        /// </summary>
        private void cachedRecordResults_ItemDisposing (object sender, TemporaryListEventArgs<LibraryContentDeletionRecordResult> e)
        {
            var recordResult = e.Data;
            var recordId = recordResult.Id;
            var accessToken = (AccessToken)null;
            ThreadSafeAccessor.AcquireAccess (ref dataAccessToken);
            try {
                accessToken = GetAccessToken (recordId);
            } finally {
                ThreadSafeAccessor.ReturnAccess (ref dataAccessToken);
            }
            var tokenAcquired = ThreadSafeAccessor.AcquireAccess (ref accessToken.token, 0);
            try {
                SaveRecordResultToStorage (recordResult);
            } catch {
            } finally {
                if (tokenAcquired)
                    ThreadSafeAccessor.ReturnAccess (ref accessToken.token);
            }
        }
        
        private void cachedRecordResults_ItemDisposed (object sender, TemporaryListEventArgs<LibraryContentDeletionRecordResult> e)
        {
        }
    }
}
