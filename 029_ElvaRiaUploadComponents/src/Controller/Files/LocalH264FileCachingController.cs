/*
 * Places a video file into the local cache under a path built from its checksum and quality
 * location. It adjusts the cached file's encryption, deletes lower-quality cached copies and can
 * remove the original afterwards. BeginProcessTask takes the OnlineDataArchivePara from the
 * controller's services and runs the steps in ReplaceOrIgnoreCacheFiles. CopyToLocalCache writes
 * the result back into para.Destination. Higher and lower quality are judged by position in a
 * fixed ascending list of locations, so any location outside that list has no higher or lower
 * neighbours.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Security.Cryptography;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Data;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Components.Controller.Files
{
    internal class LocalH264FileCachingController : ProcessControllerInThreadPool
    {
        #region implement base class methods

        private bool disposed = false;

        /// <summary>
        /// Both checks run before any file work, so a missing parameter or source fails the task
        /// without touching the cache.
        /// </summary>
        protected override void BeginProcessTask()
        {
            OnlineDataArchivePara para = this.GetService<OnlineDataArchivePara>();
            if (para == null)
            {
                throw new Exception("no archive parameter is provided.");
            }

            if (para.Source == null)
            {
                throw new Exception("no archive source is provided.");
            }

            this.ReplaceOrIgnoreCacheFiles(para);
        }

        protected override void EndProcessTask()
        {
        }

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                this.disposed = true;
            }

            base.Dispose(disposing);
        }

        #endregion

        #region properties

        /// <summary>
        /// Remove a list of cache files with lower picture quality
        /// </summary>
        public List<DataLocations> RemoveCacheWithLowerQualityList { set; get; }

        /// <summary>
        /// Do not create cache if a higher quality cache file has already existed.
        /// </summary>
        public bool SkipCachingIfHigherQualityCacheExists { set; get; }

        /// <summary>
        /// remove source data after caching. For example: move the data to cache, instead of copying it to the cache.
        /// </summary>
        public bool RemoveSourceDataAfterCaching { set; get; }

        /// <summary>
        /// encrypt cached data with ElvaRia video format.
        /// </summary>
        public bool EncryptDestinationData { set; get; }

        /// <summary>
        /// the local cache root directory full path
        /// </summary>
        public string LocalCacheRootPath { set; get; }

        /// <summary>
        /// Ordered from lowest to highest quality; list position alone decides what counts as
        /// higher or lower.
        /// </summary>
        private List<DataLocations> qualityAscendingOrder;
        #endregion

        #region constructor and destructor

        public LocalH264FileCachingController(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            this.qualityAscendingOrder = new List<DataLocations>
            {
                 DataLocations.WMV_300
                ,DataLocations.MP4_240
                ,DataLocations.MP4_360
                ,DataLocations.MP4_480
                ,DataLocations.MP4_720
                ,DataLocations.MP4_1080
            };
            // A separate copy, so editing the removal list never changes the quality order. By
            // default every lower quality is eligible for removal.
            this.RemoveCacheWithLowerQualityList = new List<DataLocations>(this.qualityAscendingOrder);
            this.EncryptDestinationData = true;
            this.SkipCachingIfHigherQualityCacheExists = false;
            this.RemoveSourceDataAfterCaching = false;
        }

        ~LocalH264FileCachingController()
        {
            Dispose(false);
        }

        #endregion

        #region private methods

        /// <summary>
        /// Steps run in a fixed order: copy, then prune lower quality, then remove the source. When
        /// the copy is skipped because a better cache exists, pruning and source removal still run
        /// and para.Destination is left unset. Example: target MP4_480 with MP4_720 already cached
        /// and skipping enabled means no copy, while WMV_300, MP4_240 and MP4_360 are still
        /// deleted.
        /// </summary>
        private void ReplaceOrIgnoreCacheFiles(OnlineDataArchivePara para)
        {
            // 1. check if there is higher quality cache
            if (!this.SkipCachingIfHigherQualityCacheExists || !this.DoesHigherQualityCacheExist(para))
            {
                this.CopyToLocalCache(para);
            }

            // 3. remove obsolete cache with lower quality
            if (this.RemoveCacheWithLowerQualityList != null && this.RemoveCacheWithLowerQualityList.Count() > 0)
            {
                this.RemoveLowerQualityCacheFiles(para);
            }

            // remove source data after caching
            if (this.RemoveSourceDataAfterCaching)
            {
                this.RemoveSourceData(para);
            }
        }

        /// <summary>
        /// Paths are compared case-insensitively after mapping each to its UNC form when GetUncPath
        /// returns one, falling back to the full local path. This lets a mapped-drive path and its
        /// network share form compare as equal when GetUncPath resolves them.
        /// </summary>
        private bool AreTheSameUri(Uri source, Uri destination)
        {
            System.IO.FileInfo sourceFileInfo = new FileInfo(source.LocalPath);
            string sourceFilePath = sourceFileInfo.GetUncPath();
            if (string.IsNullOrEmpty(sourceFilePath))
            {
                sourceFilePath = sourceFileInfo.FullName.ToLower();
            }
            else
            {
                sourceFilePath = sourceFilePath.ToLower();
            }

            System.IO.FileInfo destinationFileInfo = new FileInfo(destination.LocalPath);
            string destinationFilePath = destinationFileInfo.GetUncPath();
            if (string.IsNullOrEmpty(destinationFilePath))
            {
                destinationFilePath = destinationFileInfo.FullName.ToLower();
            }
            else
            {
                destinationFilePath = destinationFilePath.ToLower();
            }
            
            return sourceFilePath == destinationFilePath;
        }

        /// <summary>
        /// check if there is higher quality cache
        /// </summary>
        /// <param name="para"></param>
        /// <returns></returns>
        private bool DoesHigherQualityCacheExist(OnlineDataArchivePara para)
        {
            // The checksum is upper-cased the same way in every method so all of them build
            // identical cache paths.
            string checkSum = para.Source.Checksum.ToUpper();
            DataLocations locations = para.TargetLocation;
            string localCacheRootDirPath = this.LocalCacheRootPath;
            var higherQualityLocations = this.GetHigherQualityLocations(locations);
            if (higherQualityLocations != null)
            {
                foreach (DataLocations loc in higherQualityLocations)
                {
                    // Stops at the first higher-quality file found; for MP4_480 it checks MP4_720
                    // and then MP4_1080.
                    string cachedFilePath = FilePathFinder.GetCachedFilePath(localCacheRootDirPath, checkSum, loc);
                    if (File.Exists(cachedFilePath))
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// copy to local cache
        /// </summary>
        /// <param name="para"></param>
        private void CopyToLocalCache(OnlineDataArchivePara para)
        {
            LibraryDataInfo data = para.Source;
            DataLocations location = para.TargetLocation;
            string checkSum = data.Checksum.ToUpper();
            string localCacheRootDirPath = this.LocalCacheRootPath;
            Uri uri = data.Uri;
            int id = data.ID;

            // The target directory is created up front so the later Move or Copy has somewhere to
            // write.
            string cachedFilePath = FilePathFinder.GetCachedFilePath(localCacheRootDirPath, checkSum, location);
            CvTempFileController.CreateDirectoryIfNotExists(Path.GetDirectoryName(cachedFilePath));

            /// copy or move the source data to local cache, no matter it is encrypted or not
            Uri destinationFileUri = this.GetFileUri(cachedFilePath);

            // When the source already is the cache file, nothing is copied or re-encrypted, but
            // Destination is still filled in.
            if (!this.AreTheSameUri(uri, destinationFileUri))
            {
                string sourceFilePath = uri.LocalPath;
                string destinationFilePath = destinationFileUri.LocalPath;

                // File.Move and File.Copy without overwrite both fail on an existing target, so
                // any stale cache file is deleted first.
                if (File.Exists(destinationFilePath))
                {
                    File.Delete(destinationFilePath);
                }

                // Moving needs both the controller setting and the request to allow it; otherwise
                // the source stays and a copy is made.
                if (this.RemoveSourceDataAfterCaching && !para.KeepSourceDataAfterCaching)
                {
                    /// to move the file from s to d
                    File.Move(sourceFilePath, destinationFilePath);
                }
                else
                {
                    /// to put a copy of the file from s to d
                    File.Copy(sourceFilePath, destinationFilePath);
                }

                // 2. encrypt data if needed
                this.EncapsulateDestinationData(para, destinationFilePath.ToString());

            }

            // Encrypted reflects the controller setting, and the Uri is the cache location (UNC
            // form when available) rather than the source.
            LibraryDataInfo destination = new LibraryDataInfo
            {
                Checksum = data.Checksum,
                Encrypted = this.EncryptDestinationData,
                ID = id,
                Size = data.Size,
                // recreate uri due to encryption
                Uri = destinationFileUri
            };
            para.Destination = destination;
        }

        /// <summary>
        /// The UNC form is preferred so the cache file can be reached by other machines on the LAN;
        /// otherwise a local file Uri is built.
        /// </summary>
        private Uri GetFileUri(string filePath)
        {
            /// get remote uri if possible, so that other components can be 
            /// used by another PC in LAN
            System.IO.FileInfo fileInfo = new FileInfo(filePath);
            string uncPath = fileInfo.GetUncPath();
            if (string.IsNullOrEmpty(uncPath))
            {
                return new Uri(fileInfo.FullName);
            }
            else
            {
                return new Uri(uncPath);
            }
        }

        /// <summary>
        /// Changes the file only when the source's state differs from the wanted one: an encrypted
        /// source is decrypted when encryption is off, and a plain source is encrypted when it is
        /// on. Matching states leave the file as copied.
        /// </summary>
        private void EncapsulateDestinationData(OnlineDataArchivePara para, string destinationFilePath)
        {
            if (para.Source.Encrypted)
            {
                if (!this.EncryptDestinationData)
                {
                    using (var decompressor = new CvCrypto())
                    {
                        decompressor.DecryptFile(destinationFilePath);
                    }
                }
            }
            else
            {
                if (this.EncryptDestinationData)
                {
                    using (var compressor = new CvCrypto())
                    {
                        compressor.EncryptFile(destinationFilePath);
                    }
                }
            }
        }

        /// <summary>
        /// get all higher quality locations. if given location is not qualified for comparison,
        /// return null.
        /// </summary>
        /// <param name="location"></param>
        /// <returns></returns>
        private IEnumerable<DataLocations> GetHigherQualityLocations(DataLocations location)
        {
            // Example: MP4_480 sits at index 3, so this yields MP4_720 and MP4_1080. A location
            // missing from the list yields nothing.
            int index = this.qualityAscendingOrder.IndexOf(location);

            if (index < 0)
            {
                yield break;
            }
            else
            {
                for (int i = index + 1; i < this.qualityAscendingOrder.Count; ++i)
                {
                    DataLocations otherLocation = this.qualityAscendingOrder[i];
                    yield return otherLocation;
                }
                yield break;
            }
        }

        /// <summary>
        /// Yields the entries before the target that also appear in
        /// RemoveCacheWithLowerQualityList. Example: MP4_480 yields WMV_300, MP4_240 and MP4_360
        /// when all are listed. WMV_300 or an unlisted location yields nothing.
        /// </summary>
        private IEnumerable<DataLocations> GetLowerQualityLocations(DataLocations location)
        {
            int index = this.qualityAscendingOrder.IndexOf(location);

            if (index <= 0)
            {
                // it means no lower quality locations.
                yield break;
            }
            else
            {
                for (int i = 0; i < index; ++i)
                {
                    DataLocations otherLocation = this.qualityAscendingOrder[i];
                    if (this.RemoveCacheWithLowerQualityList.Contains(otherLocation))
                    {
                        yield return otherLocation;
                    }
                }
                yield break;
            }
        }

        /// <summary>
        /// remove the cached file with lower picture quality
        /// </summary>
        /// <param name="para"></param>
        private void RemoveLowerQualityCacheFiles(OnlineDataArchivePara para)
        {
            // The removal list is guaranteed non-null here because ReplaceOrIgnoreCacheFiles
            // checks it before calling.
            string checkSum = para.Source.Checksum.ToUpper();
            DataLocations locations = para.TargetLocation;
            string localCacheRootDirPath = this.LocalCacheRootPath;
            var lowerQualityLocations = this.GetLowerQualityLocations(locations);
            if (lowerQualityLocations != null)
            {
                foreach (DataLocations loc in lowerQualityLocations)
                {
                    this.RemoveCacheData(localCacheRootDirPath, checkSum, loc);
                }
            }
        }

        /// <summary>
        /// remove the specified cache
        ///     should only be invoked on a uploading machine.
        ///     Must ensure CLRs all release the resource then call this method to work:
        ///         CLR Player, Recorder, Slice.
        /// </summary>
        /// <param name="checksum"></param>
        private void RemoveCacheData(string localCacheRootDirPath, string checksum, DataLocations lowerQualityLocations)
        {
            // A missing cache file is simply skipped, so pruning is harmless when lower-quality
            // copies were never made.
            string removeFilePath = FilePathFinder.GetCachedFilePath(localCacheRootDirPath, checksum, lowerQualityLocations);
            if (File.Exists(removeFilePath))
            {
                File.Delete(removeFilePath);
            }
        }

        private void RemoveSourceData(OnlineDataArchivePara para)
        {
            // The request can veto deletion even when the controller is set to remove sources.
            if (!para.KeepSourceDataAfterCaching)
            {
                string filePath = para.Source.Uri.LocalPath;
                Uri cachedFileUri = this.GetFileUri(FilePathFinder.GetCachedFilePath(this.LocalCacheRootPath, para.Source.Checksum.ToUpper(), para.TargetLocation));
                // The same-path check keeps the cache file from being deleted when the source was
                // already in the cache. After a move the source no longer exists, so nothing is
                // deleted twice.
                if (File.Exists(filePath) && !this.AreTheSameUri(para.Source.Uri, cachedFileUri))
                {
                    File.Delete(filePath);
                }
            }
        }
        #endregion
    }
}
