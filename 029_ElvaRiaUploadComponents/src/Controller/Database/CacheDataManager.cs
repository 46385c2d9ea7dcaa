/*
 * Decides whether the files attached to a record have finished caching locally at a requested
 * quality or better. Each check first filters on record status bits (and, for data-source records,
 * on ObjectTypeId), then walks the record's chapters or audio items. An item blocks completion
 * when it has a checksum, no non-empty cached copy at the requested or a later listed quality, no
 * broken mark in the BrokenDataManager service, and a non-empty source file under the binary
 * directory. The BrokenDataManager must be resolvable from the parent provider, and the
 * constructor refuses to proceed without it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using ElvaRia.Data.Local;
using ElvaRia.Upload.Components.Data;


namespace ElvaRia.Upload.Components.Controller.Database
{
    public class CacheDataManager : IDisposable, IServiceProvider
    {
        #region basic methods here:
        /// <summary>
        /// Wraps the parent provider in a child container; the BrokenDataManager lookup below fails
        /// fast so later methods can use the service without null checks.
        /// </summary>
        public CacheDataManager(IServiceProvider parentProvider)
        {
            //init
            services = new ServiceContainer(parentProvider);
            disposed = false;
            //
            var brokenDataManager = this.GetService<BrokenDataManager>();
            if (brokenDataManager == null)
            {
                throw new Exception("no broken data manager is provided.");
            }

            // The data-source overload treats records whose ObjectTypeID differs from this value
            // as finished; 1 is only the default and can be reassigned.
            ObjectTypeId = 1;
        }//end of ctr
        ~CacheDataManager()
        {
            Dispose(false);
        }//end of dtr
        #endregion
        #region IDispose interface implement here
        public void Dispose()
        {
            // Suppressing finalization after a full dispose keeps the finalizer from running the
            // same cleanup again.
            Dispose(true);
            GC.SuppressFinalize(this);
        }//end of method

        protected virtual void Dispose(bool disposing)
        {
            // The flag turns repeated Dispose calls into no-ops; any exception from disposing the
            // container is swallowed.
            if (disposed == false)
            {
                //dispose managed resources
                try
                {
                    services.Dispose();
                }
                catch { }
                disposed = true;
            }
        }//end of method
        #endregion

        #region IServiceProvider implementation here:
        object IServiceProvider.GetService(Type serviceType)
        {
            // Forwards to the container, which falls back to the parent provider, and returns null
            // if there is no container.
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }
        #endregion

        #region properties here:
        public int ObjectTypeId { get; set; }
        #endregion

        #region public methods here:
        /// <summary>
        /// True when a non-empty cached file for the checksum exists at the given location or at
        /// any location after it in qualityAscendingOrder.
        /// </summary>
        public bool IsFileCached(string localCacheRootDirPath, string checksum, DataLocations cacheLocation)
        {
            int idx = qualityAscendingOrder.IndexOf(cacheLocation);
            // A location not in the list gives -1, clamped to 0 so every listed location is
            // checked. Example: MP4_480 is index 3, so MP4_480, MP4_720 and MP4_1080 are tried,
            // while WMV_300 tries all six.
            idx = idx < 0 ? 0 : idx;
            for (int i = idx; i < qualityAscendingOrder.Count; i++)
            {
                DataLocations dataLocation = qualityAscendingOrder[i];
                var fileInfo = new FileInfo(FilePathFinder.GetCachedFilePath(localCacheRootDirPath, checksum, dataLocation));
                // Zero-length files are ignored, so an interrupted or empty write does not count
                // as cached.
                if (fileInfo.Exists && fileInfo.Length > 0)
                {
                    return true;
                }
            }//end of for

            return false;
        }//end of IsFileCached

        /// <summary>
        /// Returns false only while some chapter still needs caching. True also covers a
        /// non-positive id, an unknown row, another object type, and a status failing StatusValid.
        /// </summary>
        public bool RecordCachingProcessFinished(int recordId, ILibraryDataSource datasource, DataLocations cacheLocation, string localCacheRootDirPath)
        {
            if (recordId <= 0)
            {
                return true;
            }

            var data = datasource.RawData;
            var recordRow = data.CV_Videos.FirstOrDefault((ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow r) => { return r.ID == recordId; });
            if (recordRow == null)
            {
                return true;
            }
            if (recordRow.ObjectTypeID != ObjectTypeId)
            {
                return true;
            }

            if (!StatusValid(recordRow.HomeStatus))
            {
                return true;
            }

            IEnumerable<ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideoChaptersRow> chapterRows = data.CV_VideoChapters.Where((ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideoChaptersRow chapterRow) => { return chapterRow.VideoID == recordId; });
            var brokenDataManager = this.GetService<BrokenDataManager>();
            string binaryDirPath = datasource.BinaryDirPath;
            foreach (ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideoChaptersRow chapterRow in chapterRows)
            {
                var checksum = chapterRow.Checksum;
                if (!string.IsNullOrEmpty(checksum))
                {
                    // A chapter blocks completion only if it is cached at neither the requested
                    // nor a later quality, is not marked broken, and has a source file to cache
                    // from.
                    if (!IsFileCached(localCacheRootDirPath, checksum, cacheLocation) && !brokenDataManager.IsDataBroken(checksum))
                    {
                        var attachedFileId = chapterRow.ID;
                        var extension = chapterRow.FileExtension;
                        // Example: chapter ID 42 with FileExtension .mp4 is looked up as
                        // binaryDirPath\Files\42.mp4; the extension is appended exactly as stored.
                        if (DoesFileExist(binaryDirPath, attachedFileId, extension))
                        {//caching not finished
                            return false;
                        }
                    }//end of if this file still needs to be cached and is not broken
                }//end of if a chapter has a non-empty checksum
            }//end of foreach chapterRow

            return true;
        }//end of method


        /// <summary>
        /// Same check for chapters taken from a package, with the record status passed in and no
        /// ObjectTypeId filter.
        /// </summary>
        public bool RecordCachingProcessFinished(int recordStatus, IEnumerable<ElvaRiaPackageUtil.ClkPackage.Chapter> chapters, string binaryDirPath, DataLocations cacheLocation, string localCacheRootDirPath)
        {
            if (!StatusValid(recordStatus))
            {
                return true;
            }

            var brokenDataManager = this.GetService<BrokenDataManager>();
            foreach (ElvaRiaPackageUtil.ClkPackage.Chapter chapter in chapters)
            {
                var checksum = chapter.Checksum;
                if (!string.IsNullOrEmpty(checksum))
                {
                    if (!IsFileCached(localCacheRootDirPath, checksum, cacheLocation) && !brokenDataManager.IsDataBroken(checksum))
                    {
                        var attachedFileId = chapter.ID;
                        var extension = chapter.Extension;
                        if (DoesFileExist(binaryDirPath, attachedFileId, extension))
                        {//caching not finished
                            return false;
                        }
                    }//end of if this file still needs to be cached and is not broken
                }//end of if a chapter has a non-empty checksum
            }//end of foreach chapterRow
            return true;
        }

        /// <summary>
        /// Audio variant of the same check; source files are looked up in the Audio folder instead
        /// of Files.
        /// </summary>
        public bool AudioRecordCachingProcessFinished(int recordStatus, IEnumerable<ElvaRiaPackageUtil.ClkPackage.Audio> chapters, string binaryDirPath, DataLocations cacheLocation, string localCacheRootDirPath)
        {
            if (!StatusValid(recordStatus))
            {
                return true;
            }

            var brokenDataManager = this.GetService<BrokenDataManager>();
            foreach (ElvaRiaPackageUtil.ClkPackage.Audio chapter in chapters)
            {
                var checksum = chapter.Checksum;
                if (!string.IsNullOrEmpty(checksum))
                {
                    if (!IsFileCached(localCacheRootDirPath, checksum, cacheLocation) && !brokenDataManager.IsDataBroken(checksum))
                    {
                        var attachedFileId = chapter.ID;
                        var extension = chapter.Extension;
                        if (DoesAudioFileExist(binaryDirPath, attachedFileId, extension))
                        {//caching not finished
                            return false;
                        }
                    }//end of if this file still needs to be cached and is not broken
                }//end of if a chapter has a non-empty checksum
            }//end of foreach chapterRow
            return true;
        }
        #endregion

        #region private methods here:
        private bool StatusValid(int status)
        {
            // Both bit 1 and bit 4 must be set. Example: status 5 passes, 1 fails for lacking 4,
            // and 6 fails for lacking 1.
            if ((status & 1) == 0)
            {
                return false;
            }
            if ((status & 4) == 0)
            {
                return false;
            }
            return true;
        }

        private bool DoesFileExist(string binaryDirPath, int chapterId, string extension)
        {
            // A missing or zero-length source file leaves nothing to cache from, so that chapter
            // does not block completion.
            var chapterFileInfo = new FileInfo(Path.Combine(binaryDirPath, @"Files\", string.Format("{0}{1}", chapterId, extension)));
            if (chapterFileInfo.Exists && chapterFileInfo.Length > 0)
            {
                return true;
            }

            return false;
        }
        private bool DoesAudioFileExist(string binaryDirPath, int chapterId, string extension)
        {
            var chapterFileInfo = new FileInfo(Path.Combine(binaryDirPath, @"Audio\", string.Format("{0}{1}", chapterId, extension)));
            if (chapterFileInfo.Exists && chapterFileInfo.Length > 0)
            {
                return true;
            }

            return false;
        }

        #endregion

        #region instance variables here:
        ServiceContainer services = null;
        /// <summary>
        /// IsFileCached relies on this order, checking the requested entry and every entry after
        /// it.
        /// </summary>
        private static List<DataLocations> qualityAscendingOrder = new List<DataLocations>
        {
            DataLocations.WMV_300,
            DataLocations.MP4_240,
            DataLocations.MP4_360,
            DataLocations.MP4_480,
            DataLocations.MP4_720,
            DataLocations.MP4_1080
        };
        private bool disposed = false;
        #endregion
    }
}
