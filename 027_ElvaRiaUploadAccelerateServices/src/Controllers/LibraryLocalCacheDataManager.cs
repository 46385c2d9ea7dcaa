/*
 * Keeps cached data as encrypted files under a local cache directory, one file per checksum and
 * quality location, and hands them back as decrypting streams. A save first writes the source to a
 * uniquely named temporary file. Then, holding the cacheAccessLock token, it encrypts that file in
 * place, moves it to its final path and prunes lower-quality copies of the same checksum. Pruning
 * keeps the highest-quality copy present and always drops a lower Local copy. Other lower copies
 * are dropped only when the FileSyncManager service reports them synced. Crypto, sync and logging
 * services come from a ServiceContainer built over the parent provider, and changing the cache
 * directory clears stale temporary files there.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Web;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Data;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.CvReader;

namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
    class LibraryLocalCacheDataManager : IDisposable, IServiceProvider, ICacheDataManager
    {
        /// <summary>
        /// Suffix that marks in-progress writes; DeleteTemporaryFiles matches on "*" plus this
        /// value, so any final cache file ending with it would be swept away too.
        /// </summary>
        private const String TEMPORARY_FILE_EXTENSION = ".tempcache";

        private bool disposed = false;

        private ServiceContainer services = null;

        /// <summary>
        /// Token passed by reference to ThreadSafeAccessor around saves, cleanups and directory
        /// changes; GetCacheData reads without taking it.
        /// </summary>
        private int cacheAccessLock = 0;

        /// <summary>
        /// Locations in rising quality; DeleteSyncOrCachedFiles walks this list from its end, so
        /// the order decides which copy survives pruning.
        /// </summary>
        private List<DataLocations> qualityAscendingOrder = null;

        private String localCacheDirPath = null;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Disposes the owned service container once; the disposed flag turns repeat calls into
        /// no-ops, and a throwing container is swallowed so the flag still gets set. The
        /// finalizer's disposing=false call takes the same path.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposed == false)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                    // Ignore Dispose exception when handle fail to dispose its service
                }

                disposed = true;
            }
        }

        Object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null) return services.GetService(serviceType);
            else return null;
        }

        /// <summary>
        /// Returns null when the file for this checksum and location is missing or empty; otherwise
        /// the caller owns the decrypting stream and must dispose it to release the file handle.
        /// </summary>
        Stream ICacheDataManager.GetCacheData(Guid checksum, DataLocations location)
        {
            String checksumStr = checksum.ToUpper();
            String localCacheRootDirPath = LocalCacheDirPath;
            String localFilePath = GetLocalCachedFile(localCacheRootDirPath, checksumStr, location);
            if (String.IsNullOrEmpty(localFilePath) == false)
            {
                Stream localFileStream = GetLocalCachedFileStream(localFilePath);

                return localFileStream;
            }
            else return null;
        }

        void ICacheDataManager.SaveCacheData(Stream source, long size, Guid checksum, DataLocations location)
        {
            String localCacheRootDirPath = LocalCacheDirPath;
            String checksumStr = checksum.ToUpper();

            // The temporary file is written before the token is taken, so a long copy from source
            // does not hold up other cache operations; only encrypt, move and prune run under the
            // token.
            String tempFilePath = SaveDataToLocal(localCacheDirPath, source, size);
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref cacheAccessLock);

                bool checkOnline = true;
                MoveFileToLocal(tempFilePath, localCacheDirPath, location, checksumStr);
                // Pruning runs after the move so the new file counts as an existing copy: saving
                // High while only Low exists keeps High and deletes Low once it is reported
                // synced, but if HighPreferMid already exists the new High copy is itself a
                // pruning candidate.
                DeleteSyncOrCachedFiles(localCacheRootDirPath, checksumStr, checkOnline);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref cacheAccessLock);

                // After a successful move nothing remains at the temporary path; this delete
                // covers a failed encryption or move, which would otherwise leave a .tempcache
                // file until the directory is next set.
                FileUtil.DeleteFileSilently(tempFilePath);
            }
        }

        void ICacheDataManager.CleanCacheData(Guid checksum)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref cacheAccessLock);

                String localCacheRootDirPath = LocalCacheDirPath;
                // Runs only the pruning step, so the highest-quality copy of the checksum is kept
                // and just the lower copies can be removed.
                String checksumStr = checksum.ToUpper();
                bool checkOnline = true;
                DeleteSyncOrCachedFiles(localCacheRootDirPath, checksumStr, checkOnline);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref cacheAccessLock);
            }
        }

        bool ICacheDataManager.IsCacheExisted(Guid checksum, DataLocations location)
        {
            return false;
        }

        public String LocalCacheDirPath
        {
            get { return localCacheDirPath; }
            // A new path has its leftover temporary files cleared while the token is held;
            // assigning the current value again skips that sweep.
            set
            {
                try
                {
                    ThreadSafeAccessor.AcquireAccess(ref cacheAccessLock);

                    if (localCacheDirPath != value)
                    {
                        localCacheDirPath = value;
                        String localCacheRootDirPath = localCacheDirPath;
                        DeleteTemporaryFiles(localCacheRootDirPath);
                    }
                }
                finally
                {
                    ThreadSafeAccessor.ReturnAccess(ref cacheAccessLock);
                }
            }
        }

        public LibraryLocalCacheDataManager(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            this.cacheAccessLock = 0;
            this.localCacheDirPath = null;
            // Six entries, so pruning starts at index 5 (HighPreferMid) and ends at index 0
            // (Local).
            this.qualityAscendingOrder = new List<DataLocations>() { 
                DataLocations.Local, 
                DataLocations.Sync, 
                DataLocations.Low,
                DataLocations.Mid,
                DataLocations.High,
                DataLocations.HighPreferMid
            };
        }

        ~LibraryLocalCacheDataManager()
        {
            Dispose(false);
        }

        /// <summary>
        /// Builds the path with FilePathFinder and treats a zero-length file like a missing one,
        /// returning null for both so callers never open an empty entry.
        /// </summary>
        private String GetLocalCachedFile(String localCacheRootDirPath, String checksum, DataLocations location)
        {
            String cachedFilePath = FilePathFinder.GetCachedFilePath(localCacheRootDirPath, checksum, location);
            FileInfo localCachedFile = new FileInfo(cachedFilePath);
            if (localCachedFile.Exists == true && localCachedFile.Length > 0)
            {
                return localCachedFile.FullName;
            }
            else return null;
        }

        private Stream GetLocalCachedFileStream(String filePath)
        {
            // ReadWrite and Delete sharing lets other readers and writers open, replace or delete
            // the same file while this stream is open.
            FileStream rawFileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete);
            CvDecryptedFileStream localFileStream = new CvDecryptedFileStream(rawFileStream);

            return localFileStream;
        }

        /// <summary>
        /// The cached-file directory is created on demand, and a fresh Guid name keeps concurrent
        /// saves from colliding. A missing or zero-length result throws after the partial file is
        /// removed, so callers only ever get a path to a non-empty temporary file.
        /// </summary>
        private String SaveDataToLocal(String localCacheRootDirPath, Stream source, long size)
        {
            String cachedFileDirPath = FilePathFinder.GetCachedFileDirPath(localCacheDirPath);
            if (Directory.Exists(cachedFileDirPath) == false)
            {
                Directory.CreateDirectory(cachedFileDirPath);
            }

            Guid tempFileId = Guid.NewGuid();
            String temporaryFileName = tempFileId.ToUpper() + TEMPORARY_FILE_EXTENSION;
            String tempFilePath = Path.Combine(cachedFileDirPath, temporaryFileName);

            try
            {
                FileUtil.SaveFile(source, size, tempFilePath);
                FileInfo tempFile = new FileInfo(tempFilePath);
                if (tempFile.Exists == false)
                {
                    throw new IOException("Unable to save file to local cache folder.");
                }
                else if (tempFile.Length <= 0)
                {
                    throw new Exception("Unable to retrieve file data to save to local cache folder.");
                }
                else
                {
                    return tempFilePath;
                }
            }
            catch (Exception)
            {
                // Clean up temporary file
                FileUtil.DeleteFileSilently(tempFilePath);

                throw;
            }
        }

        private void MoveFileToLocal(String sourceFilePath, String localCacheRootDirPath, DataLocations location, String checksum)
        {
            String destFilePath = FilePathFinder.GetCachedFilePath(localCacheDirPath, checksum, location);
            // Encryption happens in place on the temp file, before it reaches the final path.
            // GetLocalCachedFileStream decrypts on read.
            CvCrypto cvCrypto = this.GetService<CvCrypto>();
            cvCrypto.EncryptFile(sourceFilePath);

            // An existing destination is deleted first because File.Move will not overwrite, so a
            // new save replaces the file for that checksum and location outright.
            if (File.Exists(destFilePath))
            {
                File.Delete(destFilePath);
            }
            File.Move(sourceFilePath, destFilePath);
        }

        /// <summary>
        /// Only *.tempcache files directly in the cached-file directory are removed; a missing
        /// directory is a no-op, and a file that cannot be deleted is skipped so the sweep goes on.
        /// </summary>
        private void DeleteTemporaryFiles(String localCacheRootDirPath)
        {
            String cachedFileDirPath = FilePathFinder.GetCachedFileDirPath(localCacheRootDirPath);
            DirectoryInfo cachedFileDir = new DirectoryInfo(cachedFileDirPath);
            if (cachedFileDir.Exists == false)
            {
                return;
            }

            String searchPattern = "*" + TEMPORARY_FILE_EXTENSION;
            FileInfo[] tempFileArray = cachedFileDir.GetFiles(searchPattern);
            foreach (FileInfo tempFile in tempFileArray)
            {
                try
                {
                    tempFile.Delete();
                }
                catch
                {
                    // Ignore error when delete temp file
                }
            }
        }

        /// <summary>
        /// duplicatedChecksumIndex stays -1 until the first existing file is met walking down from
        /// the highest quality. That file is kept and every existing lower copy becomes a deletion
        /// candidate. Example: with files at Mid (index 3) and Local (index 0), the index becomes
        /// 3. Low and Sync are absent and skipped, and Local is deleted.
        /// </summary>
        private void DeleteSyncOrCachedFiles(String localCacheRootDirPath, String checksum, bool checkOnline)
        {
            int duplicatedChecksumIndex = -1;
            for (int level = qualityAscendingOrder.Count - 1; level >= 0; level--)
            {
                DataLocations location = qualityAscendingOrder[level];

                if (duplicatedChecksumIndex < 0)
                {
                    // If level of file is highest so far, try to check file existence and set level
                    bool isFileCached = IsFileCached(localCacheRootDirPath, checksum, location);
                    if (isFileCached == true)
                    {
                        duplicatedChecksumIndex = level;
                    }
                }
                else
                {
                    // If level of file is lower than existing one, try to unload it
                    bool isCachedFileExisted = IsFileCached(localCacheDirPath, checksum, location);
                    if (isCachedFileExisted == true)
                    {
                        bool doDeleteFile = false;
                        // Local copies are dropped without asking the sync manager; other lower
                        // copies stay unless IsFileSync reports them synced, with checkOnline
                        // passed through.
                        if (location == DataLocations.Local)
                        {
                            doDeleteFile = true;
                        }
                        else
                        {
                            bool isFileSync = IsFileSync(checksum, location, checkOnline);
                            if (isFileSync == true)
                            {
                                doDeleteFile = true;
                            }
                        }

                        // Try to unload cached file
                        if (doDeleteFile == true)
                        {
                            try
                            {
                                DeleteCachedFile(localCacheRootDirPath, checksum, location);
                            }
                            catch (Exception e)
                            {
                                ILogWriter logWriter = this.GetService<ILogWriter>();
                                logWriter.WriteError(
                                    e,
                                    "Error occurred while deleting duplicated cached file.",
                                    "{D479510E-D106-4ADA-B6AC-44B8D90126DB}");
                            }
                        }
                    }
                }
            }
        }

        private bool IsFileSync(String checksum, DataLocations location, bool checkOnline)
        {
            FileSyncManager syncManager = this.GetService<FileSyncManager>();
            if (syncManager.IsDataSync(checksum, checkOnline, location))
            {
                return true;
            }
            else return false;
        }

        /// <summary>
        /// Same existence and non-empty test as GetLocalCachedFile, giving a flag instead of the
        /// path.
        /// </summary>
        private bool IsFileCached(String localCacheRootDirPath, String checksum, DataLocations location)
        {
            String cachedFilePath = FilePathFinder.GetCachedFilePath(localCacheRootDirPath, checksum, location);
            FileInfo localCachedFile = new FileInfo(cachedFilePath);
            if (localCachedFile.Exists == true && localCachedFile.Length > 0)
            {
                return true;
            }
            else return false;
        }

        private void DeleteCachedFile(String localCacheRootDirPath, String checksum, DataLocations location)
        {
            String cachedFilePath = FilePathFinder.GetCachedFilePath(localCacheRootDirPath, checksum, location);
            if (File.Exists(cachedFilePath))
            {
                File.Delete(cachedFilePath);
            }
        }
    }
}
