/*
 * Uploads one package's cover image as a thread-pool process task. BeginProcessTask clears the
 * stop flag and runs UploadImages, which demands six services before UploadCoverImages resolves
 * the record GUID, builds a cover identifier in CoverImageUploaded and stops there if that
 * identifier is already synced. Otherwise UploadFileAsCover builds a temporary cover file (a
 * package cover copy, a video thumbnail or the default audio image), syncs it under the same
 * identifier, records the identifier in XML and deletes the temp file. The _identifier field
 * carries the value between those two steps, so CoverImageUploaded must run first. Failures in
 * this chain are logged rather than rethrown, and a stop request surfaces as
 * OperationCanceledException only after the upload returns.
 */
using ElvaRia.Upload.Components.Conversion;
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.Files;
using ElvaRia.Upload.Components.Data;
using ElvaRiaPackageUtil;
using System;
using System.IO;
using System.Linq;
using System.Net;

namespace ElvaRia.Upload.Components.Net.Upload
{
    public class RecordCoverImageUploader : ProcessControllerInThreadPool
    {
        private bool disposed = false;
        /// <summary>
        /// Set by EndProcessTask and read once, after UploadCoverImages returns; it never
        /// interrupts an upload already under way, it only turns the finished run into an
        /// OperationCanceledException.
        /// </summary>
        private bool stopping = false;

        /// <summary>
        /// Written by CoverImageUploaded and read by UploadFileAsCover and the log messages; it
        /// keeps its last value between runs of the same instance.
        /// </summary>
        private string _identifier;

        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
            }
            base.Dispose(disposing);
        }

        protected override void BeginProcessTask()
        {
            // Cleared on each start so a stop requested during an earlier run does not mark this
            // one as cancelled.
            stopping = false;
            UploadImages();
        }

        protected override void EndProcessTask()
        {
            stopping = true;
        }

        public RecordCoverImageUploader(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            stopping = false;

            // When no displayer is supplied, a do-nothing EmptyIDisplayer is registered, so every
            // later displayer.Message write can skip a null check.
            var displayer = this.GetService<IDisplayer>();
            if (displayer == null)
            {
                services.AddService(typeof(IDisplayer), new EmptyIDisplayer());
            }
        }

        //Only upload cover image
        private void UploadImages()
        {

            // Every required service is checked before any work starts; a missing one throws here,
            // so nothing is copied or uploaded.
            if (this.GetService<ClkPackage>() == null)
            {
                throw (new Exception("no clkpackage info is provided."));
            }

            if (this.GetService<RecordSyncManager>() == null)
            {
                throw (new Exception("no record sync manager is provided."));
            }

            if (this.GetService<FileSyncManager>() == null)
            {
                throw (new Exception("no file sync manager is provided."));
            }

            if (this.GetService<FileSyncController>() == null)
            {
                throw (new Exception("no file sync controller is provided."));
            }

            if (this.GetService<CvTempFileController>() == null)
            {
                throw (new Exception("no temp file controller is provided."));
            }

            if (this.GetService<CvImageConverter>() == null)
            {
                throw (new Exception("no image converter is provided."));
            }

            //Upload main cover image
            UploadCoverImages();

            // Only checked after the whole cover upload has finished or failed, so cancellation
            // takes effect at the end rather than mid-transfer.
            if (stopping)
            {
                throw (new OperationCanceledException());
            }
        }

        private void UploadCoverImages()
        {
            var displayer = this.GetService<IDisplayer>();
            var clkPkg = this.GetService<ClkPackage>();
            try
            {

                // RecordSyncManager maps the package ID to the record GUID that both the sync
                // check and the upload are keyed by.
                Guid recordGuid = GetRecordGuid(clkPkg);

                //Check cover image
                displayer.Message = "Checking cover image online status...";
                // True only when a source file was found, an identifier was made from it, and the
                // file sync manager reports that identifier as synced; in that case no cover file
                // is built.
                if (CoverImageUploaded(recordGuid, clkPkg))
                {
                    displayer.Message = "Cover image is already uploaded.";

                    ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(null, $"The cover image has already existed in Online. Video ID: {clkPkg.ID}; Cover Image Identifier: {_identifier}", "{C7327F7C-D34A-47F7-BA75-3A510DF115FA}");

                    return;
                }

                //Prepare a cover image file and upload
                UploadFileAsCover(recordGuid, clkPkg);

            }
            catch (Exception x)
            {
                // Any failure in the steps above, including the exceptions thrown by
                // CoverImageUploaded and the WebException or LibraryRecordException from
                // UploadFileAsCover, is logged here and swallowed, so UploadImages still reaches
                // its stop check.
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(x, $"Failed to upload cover image. Video ID: {clkPkg.ID}; Cover Image Identifier: {_identifier}", "{1BCD03ED-8133-4433-A453-0D1BEFF09181}");
            }
        }

        private Guid GetRecordGuid(ClkPackage clkPkg)
        {
            var recordSyncManager = this.GetService<RecordSyncManager>();
            return recordSyncManager.GetVideoGuid(clkPkg.ID);
        }

        /// <summary>
        /// The source order is the package cover, then the first video chapter, then the first
        /// audio file, matching GetCoverImageFile. For video and audio the identifier comes from
        /// the media file itself, not from the image later made from it. When no source file
        /// qualifies, this returns false without setting _identifier, except for audio, which throws.
        /// </summary>
        private bool CoverImageUploaded(Guid recordGuid, ClkPackage clkPkg)
        {
            string coverImageFile = null;
            if (this.CoverImageExistsInPackage(clkPkg))
            {
                // The identifier below is made from the temp copy returned here, not from the
                // package's own image path.
                coverImageFile = this.GetCoverImageFromPackage(clkPkg);
            }
            else if (clkPkg.Package_Type == ClkPackage.ObjectType.Video)
            {
                // A video with no chapters throws, but a first chapter whose file is missing or
                // empty only leaves coverImageFile null, giving false.
                if (clkPkg.Chapters == null || !clkPkg.Chapters.Any())
                {
                    throw new Exception("no chapter in record to extract thumbnail.");
                }

                var chapter = clkPkg.Chapters.FirstOrDefault();
                if (chapter != null && !string.IsNullOrEmpty(chapter.Path))
                {
                    var file = new FileInfo(chapter.Path);
                    //zero file size is banned
                    if (file.Exists && file.Length > 0)
                    {
                        coverImageFile = file.FullName;
                    }
                }
            }
            else if (clkPkg.Package_Type == ClkPackage.ObjectType.Audio)
            {
                if (clkPkg.Audios == null || !clkPkg.Audios.Any())
                {
                    throw new Exception($"No audio chapter in record can be used to uniquely identify a default cover image.");
                }

                var audio = clkPkg.Audios.FirstOrDefault();
                if (audio != null && !string.IsNullOrEmpty(audio.Path))
                {
                    var file = new FileInfo(audio.Path);
                    //zero file size is banned
                    if (file.Exists && file.Length > 0)
                    {
                        coverImageFile = file.FullName;
                    }
                }

                // Unlike the video branch, an unusable first audio file throws instead of
                // returning false.
                if (String.IsNullOrEmpty(coverImageFile))
                {
                    throw new Exception($"No usable audio file in record can be used to uniquely identify a default cover image.");
                }
            }

            if (!String.IsNullOrEmpty(coverImageFile))
            {
                //create identifier
                var fileSync = this.GetService<FileSyncManager>();

                // The field is set before the sync check, so it stays available to
                // UploadFileAsCover when the check returns false.
                _identifier = fileSync.CreateCoverImageIdentifier(recordGuid, coverImageFile);

                //check if this identifier is uploaded
                if (fileSync.IsCoverImageSynced(recordGuid, _identifier, true))
                {
                    //the cover image is already synced
                    return true;
                }
            }

            return false;
        }

        private bool CoverImageExistsInPackage(ClkPackage clkPkg)
        {
            if (clkPkg.CoverImage == null)
            {
                return false;
            }
            string imagePath = clkPkg.CoverImage.Path;
            if (string.IsNullOrEmpty(imagePath))
            {
                return false;
            }

            FileInfo fileInfo = new FileInfo(imagePath);
            // A zero-length file counts as absent, the same rule applied to chapter and audio
            // files.
            if (!fileInfo.Exists || fileInfo.Length <= 0)
            {
                return false;
            }

            return true;
        }

        private string GetCoverImageFromPackage(ClkPackage clkPkg)
        {
            // get the image file
            string imageFile = clkPkg.CoverImage.Path;

            string ext = Path.GetExtension(imageFile);
            var tempController = this.GetService<CvTempFileController>();

            // Working on a temp copy means the finally block in UploadFileAsCover deletes only the
            // copy and leaves the package's image in place.
            string tempImageFile = tempController.GetTempFile(ext, false);
            //copy the file to a temp file and use it
            File.Copy(imageFile, tempImageFile);

            var fileInfo = new FileInfo(tempImageFile);
            if (fileInfo.Exists && fileInfo.Length > 0)
            {
                //image cover is existed in this package, just return it
                return fileInfo.FullName;
            }

            // Null for an empty copy makes CoverImageUploaded return false and UploadFileAsCover
            // report that no cover image is available.
            return null;
        }

        //thumbnail image as cover

        private string GetThumbnailImageAsCoverFromPackage(ClkPackage clkPkg)
        {
            string videoLocalPath = null;

            var tempController = this.GetService<CvTempFileController>();

            try
            {
                //get thumbnail from the package (video only)
                if (clkPkg.Chapters == null || !clkPkg.Chapters.Any())
                {
                    return null;
                }

                var chapter = clkPkg.Chapters.FirstOrDefault();
                // The chapter file must exist on disk before Extract is called; the extracted path
                // is then treated as temporary and removed in the finally block.
                if (chapter != null && File.Exists(chapter.Path))
                {
                    videoLocalPath = chapter.Extract();
                }
                else
                {
                    ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(null, $"The video file cannot be located whilst generating the cover image: {chapter.Path}", "{CA3C7BB7-24FD-4574-B791-52A71D9A813E}");
                    return null;
                }

                var imgExt = ".jpg";
                string thumbnailImageFile = tempController.GetTempFile(imgExt, false);

                var thumbnailer = this.GetService<CvImageConverter>();

                // Only a true result with a non-empty output file is accepted; otherwise the
                // temporary .jpg is deleted and null returned.
                if (thumbnailer.CreateThumbnailImageForCover(videoLocalPath, thumbnailImageFile))
                {
                    FileInfo thumbnailImageInfo = new FileInfo(thumbnailImageFile);
                    if (thumbnailImageInfo.Exists && thumbnailImageInfo.Length > 0)
                    {
                        return thumbnailImageInfo.FullName;
                    }
                }

                //delete thumbnail image file if thumbnail not generated or generated fail
                CvFileController.DeleteFileIfExists(thumbnailImageFile);
                return null;
            }
            catch
            {
                throw;
            }
            finally
            {
                // Runs on every exit, including the early null returns and rethrown exceptions, so
                // the extracted video copy does not outlive this call.
                CvFileController.DeleteFileIfExists(videoLocalPath);
            }
        }

        private string LoadDefaultAudioImage()
        {
            var tempController = this.GetService<CvTempFileController>();
            var ext = ".jpg";
            string thumbnailImageFile = tempController.GetTempFile(ext, false);

            // The default image is written to a fresh temp file, so it is deleted after upload
            // like the other cover sources.
            ImageData.LoadAudioDefaultCoverImage(thumbnailImageFile);
            return thumbnailImageFile;
        }

        private string GetCoverImageFile(ClkPackage clkPkg)
        {
            string coverImageFile = null;
            var displayer = this.GetService<IDisplayer>();
            // If there is no usable package cover and the package type is neither video nor audio,
            // the result is null.
            if (this.CoverImageExistsInPackage(clkPkg))
            {
                coverImageFile = this.GetCoverImageFromPackage(clkPkg);
            }
            else if (clkPkg.Package_Type == ClkPackage.ObjectType.Video)
            {
                displayer.Message = "Creating thumbnail for cover image ...";
                coverImageFile = this.GetThumbnailImageAsCoverFromPackage(clkPkg);
            }
            else if (clkPkg.Package_Type == ClkPackage.ObjectType.Audio)
            {
                displayer.Message = "Loading default audio cover image ...";
                coverImageFile = this.LoadDefaultAudioImage();
            }
            return coverImageFile;
        }

        private void UploadFileAsCover(Guid recordGuid, ClkPackage clkPkg)
        {
            string coverImageFile = null;
            try
            {
                // A fresh temp file is built here, separate from any copy made during the
                // identifier check, and it is the one deleted in the finally block.
                coverImageFile = GetCoverImageFile(clkPkg);
                var displayer = this.GetService<IDisplayer>();
                if (String.IsNullOrEmpty(coverImageFile))
                {
                    displayer.Message = "No cover image is available!";
                    return;
                }

                displayer.Message = "Uploading cover image...";

                //Upload cover image
                var fileSync = this.GetService<FileSyncController>();
                //Use SyncCoverImageFileV2
                fileSync.SyncCoverImageFileV2(recordGuid, _identifier, coverImageFile);

                displayer.Message = "Cover image uploaded.";

                var fileSyncManager = this.GetService<FileSyncManager>();
                //save the cover image identifier in a xml file (do not save to db)
                fileSyncManager.SaveDataSyncInfoToXml(_identifier);

                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(null, $"The cover image identifier is saved. Video ID: {clkPkg.ID}; Cover Image Identifier: {_identifier}", "{210DB28B-5FF2-4250-BD7B-5AC5E3B35CBD}");
            }
            catch (WebException webex)
            {
                // A WebException leaves unwrapped, while any other failure is wrapped in
                // LibraryRecordException tagged with the record ID and the MainCoverImage type.
                throw webex;
            }
            catch (Exception e)
            {
                throw new LibraryRecordException("An error occurred while uploading cover image", e)
                {
                    RecordId = clkPkg.ID,
                    RecordType = RecordTypes.MainCoverImage
                };
            }
            finally
            {
                // Deletes the temp cover file on success and failure alike; it is null when
                // GetCoverImageFile threw or found nothing.
                CvFileController.DeleteFileIfExists(coverImageFile);
            }
        }
    }
}
