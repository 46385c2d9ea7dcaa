/*
 * Resets a record's upload or conversion state. ResyncRecord gives every chapter a new checksum,
 * drops the record's sync information and Uploaded status, and clears the home links.
 * ReconvertRecord deletes the cached and converted chapter files and clears the wireless links.
 * Both methods mark the record Running first and Completed combined with Stopped at the end.
 * Construction requires a RecordSyncManager from the parent provider, and dispose releases the
 * owned container.
 */
using ElvaRia.Upload.Components.Conversion;
using ElvaRia.Upload.Components.Controller.Files;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Data;
using ElvaRia.Upload.Forms.Models;
using ElvaRiaPackageUtil;
using System;
using System.ComponentModel.Design;
using System.Data;
using System.IO;

namespace ElvaRia.Upload.Forms.Controller.Database
{
    class ResyncManager : IDisposable, IServiceProvider
    {
        private bool disposed = false;
        private ServiceContainer services;

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    // Container exceptions are ignored, so the object is still marked disposed.
                    this.services.Dispose();
                }
                catch
                {
                    // ignore exceptions
                }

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

            return null;
        }

        #endregion

        public ResyncManager(IServiceProvider parentProvider)
        {
            // The new container is empty, so RecordSyncManager must come from the parent provider.
            // Without it, construction fails at once instead of later inside ResyncRecord.
            this.services = new ServiceContainer(parentProvider);
            if (this.GetService<RecordSyncManager>() == null)
                throw new Exception("no record sync service is provided.");
        }

        ~ResyncManager()
        {
            this.Dispose(false);
        }

        public void ResyncRecord(RecordDetails recordInfo)
        {
            recordInfo.Status = ProcessStatus.Running;
            // Checksums are replaced before the sync info is removed. An exception in either step
            // skips everything after it, including clearing the links and the final status.
            this.ReallocateChecksum(recordInfo.ID);
            this.RemoveRecordSyncInfo(recordInfo.ID);
            recordInfo.HomeLink = null;
            recordInfo.HomeEmbeddedLink = null;
            recordInfo.Status = ProcessStatus.Completed | ProcessStatus.Stopped;
        }

        public void ReconvertRecord(RecordDetails recordInfo)
        {
            recordInfo.Status = ProcessStatus.Running;
            this.DeletedCachedRecords(recordInfo.ID);
            recordInfo.WirelessLink = null;
            recordInfo.WirelessEmbeddedLink = null;
            recordInfo.Status = ProcessStatus.Completed | ProcessStatus.Stopped;
        }

        void DeletedCachedRecords(int id)
        {
            using (ClkPackage package = new ClkPackage())
            {
                // The manager passes itself as the service provider used to read the record.
                ModelInitializer.ReadRecord(this, package, id);
                foreach (ClkPackage.Chapter chapter in package.Chapters)
                {
                    // A chapter's cached data file is deleted only when its path is set and the
                    // file exists.
                    if (chapter.CachedData != null && !string.IsNullOrEmpty(chapter.CachedData.Path) && File.Exists(chapter.CachedData.Path))
                        File.Delete(chapter.CachedData.Path);

                    // For checksum AB12 the file is <BinaryDataDirPath>Cache\Converted
                    // Files\AB12.wmv; a missing file is skipped.
                    string convertedFile = string.Format(@"{0}Cache\Converted Files\{1}.wmv",  CvState.BinaryDataDirPath, chapter.Checksum);
                    if (File.Exists(convertedFile)) File.Delete(convertedFile);
                }
            }
        }

        void ReallocateChecksum(int id)
        {
            using (ElvaRiaVideo video = new ElvaRiaVideo())
            {
                using (ElvaRiaPackageUtil.Database db = new ElvaRiaPackageUtil.Database(CvState.DatabaseFilePath))
                {
                    using (var cvCalculator = new CvCalculator())
                    {
                        // Constraints are turned off so that loading only the chapters table does
                        // not fail on rules tied to the typed dataset's empty tables.
                        video.EnforceConstraints = false;
                        DataSet dstElvaRiaVideo = video;
                        string commandText = string.Format("SELECT * FROM CV_VideoChapters WHERE VideoID={0} ORDER BY ChapterNumber;", id);
                        db.Fill(ref dstElvaRiaVideo, video.CV_VideoChapters.TableName, commandText);
                        foreach (ElvaRiaVideo.CV_VideoChaptersRow chapterRow in video.CV_VideoChapters.Rows)
                        {
                            Guid syncId = Guid.NewGuid();
                            // The new checksum is the uppercase MD5 text of
                            // "oldChecksum_userName_guid", for example "AB12_user_<guid>". Because
                            // the GUID is new each time, the result differs on every resync, even
                            // for the same user.
                            var md5Str = cvCalculator.Md5CalcStr(string.Format("{0}_{1}_{2}", chapterRow.Checksum, CvState.HomeUser.UserName, syncId.ToString()));
                            chapterRow.Checksum = md5Str.ToUpper();
                        }
                        // All changed chapter rows are written back to CV_VideoChapters in a
                        // single update.
                        db.Update(ref dstElvaRiaVideo, video.CV_VideoChapters.TableName);
                    }
                }
            }
        }

        private void RemoveRecordSyncInfo(int id)
        {
            this.GetService<RecordSyncManager>().RemoveRecordSyncInfo(id);
            using (var statusUpdater = new HomeStatusUpdater())
            {
                // The Uploaded flag is cleared after the sync info is gone, marking the record as
                // not uploaded.
                statusUpdater.UpdateHomeStatus(id, false, CvDbConstants.HomeStatus.Uploaded);
            }
        }
    }
}
