/*
 * Deletes the cached files left for one library record. The record is loaded into a ClkPackage,
 * then its cover image cache file is removed. For each chapter the thumbnail, the cached data file
 * and the cache file located from the chapter checksum are removed. DataLocation is the only state
 * kept between calls, and it picks which cache path FilePathFinder returns for chapters. Failures
 * are logged under their own identifiers rather than thrown, so a caller cannot tell whether
 * anything was deleted; only ThreadAbortException is passed on.
 */
using System;
using ElvaRia.Upload.Components.Data;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;
using System.Threading;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Forms.Controller
{
    /// <summary>
    /// Description: Clean unused data reside in cache folder, including local coder image and chapter files.
    /// </summary>
    internal class CachedFileController : IDisposable
    {
        //====================================================================//
        // Class/Object members
        //====================================================================//
        private Boolean blDisposed;


        //====================================================================//
        // Class/Object properties
        //====================================================================//
        public ElvaRia.Upload.Components.Controller.Database.DataLocations DataLocation { get; set; }


        //====================================================================//
        // Class/Object Constructors
        //====================================================================//
        public CachedFileController()
        {
            this.blDisposed = false;
            // Set this before CleanCachedFiles when the chapter cache files belong to another
            // location, because CleanChapterFileCache reads it once per run.
            this.DataLocation = CvState.DefaultOnlineLocation;
        }

        ~CachedFileController()
        {
            // Runs only if Dispose() was never called, since Dispose() suppresses finalization.
            this.Dispose(false);
        }


        #region Dispose Control
        //====================================================================//
        // Class/Object Methods for dispose control
        //====================================================================//
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(Boolean blDisposing)
        {
            // Repeated calls leave the flag as it is; the method touches no other state.
            if(!this.blDisposed)
            {
                this.blDisposed = true;
            }
        }
        #endregion


        //====================================================================//
        // Class/Object Methods
        //====================================================================//

        internal void CleanCachedFiles(int intRecordId)
        {
            try
            {
                using (ClkPackage clkPkg = new ClkPackage())
                {
                    // The package is read here, and both clean steps must run inside this using
                    // block, because they read CoverImage and Chapters from it before it is
                    // disposed.
                    clkPkg.ReadLibraryRecord(false, intRecordId, CvState.DatabaseFilePath, CvState.BinaryDataDirPath);

                    //================================================================//
                    // Clean cover image
                    //================================================================//
                    CleanCoverImageCache(clkPkg);
                    CleanChapterFileCache(clkPkg);
                }
            }
            catch (ThreadAbortException ex)
            {
                // ThreadAbortException is passed on instead of logged, so an aborted worker thread
                // is not reported as a cleaning failure.
                throw ex;
            }
            catch (Exception ex)
            {
                // Any other failure is logged and swallowed, so no partial-cleanup status reaches
                // the caller.
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{59B98CEC-21AF-4d00-963A-FAB7A6F57ED0}");
            }
        }



        private void CleanCoverImageCache(ClkPackage lpClkPkg)
        {
            try
            {
                // Each missing link in the chain ends the method quietly, so a record without a
                // cover image or without a cached copy is not an error.
                if (lpClkPkg == null) return;
                if (lpClkPkg.CoverImage == null) return;
                if (lpClkPkg.CoverImage.CachedData == null) return;
                
                Forms.Controller.CvFileController.DeleteFileIfExists(lpClkPkg.CoverImage.CachedData.Path);
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{3B700DD3-99B0-493f-A229-29DE7126E64A}");
            }
        }

        private void CleanChapterFileCache(ClkPackage clkPkg)
        {
            try
            {
                // Both values are read once, so all chapters in this run resolve their cache path
                // against the same directory and location.
                var localDataLocation = CvState.CacheDataDirPath;
                var dataLocation = this.DataLocation;

                // Each chapter has its own try block, so a failing delete on one chapter is logged
                // and the loop goes on with the next; the outer catch sees failures such as a null
                // Chapters collection.
                foreach (var objChapter in clkPkg.Chapters)
                {
                    var strChecksum = objChapter.Checksum;
                    try
                    {
                        if (objChapter.Thumbnail != null)
                            CvFileController.DeleteFileIfExists(objChapter.Thumbnail.Path);

                        if (objChapter.CachedData != null)
                            CvFileController.DeleteFileIfExists(objChapter.CachedData.Path);

                        // A third file per chapter, located by checksum rather than stored on the
                        // chapter; DeleteFileIfExists returns quietly when the path is null, empty
                        // or absent.
                        var cachedFilePath = Components.Data.FilePathFinder.GetCachedFilePath(localDataLocation, strChecksum, dataLocation);
                        CvFileController.DeleteFileIfExists(cachedFilePath);
                    }
                    catch (ThreadAbortException ex) { throw ex; }
                    catch (Exception ex)
                    {
                        LoggerManager<CvLogger>.RecordMessage(ex, null, "{240F1B13-EA2F-4251-8C9D-05F9C5FEE76D}");
                    }
                }
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{546A943C-8369-4340-AEDE-3A7C0A49C55D}");
            }
        }
    }
}
