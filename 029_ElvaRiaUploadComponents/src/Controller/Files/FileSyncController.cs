/*
 * Uploads cover images, video thumbnails, resource files and subtitles from the local machine to
 * the library server, each encoded as a base64 string and sent with the current user's name and
 * password. Services are resolved from a ServiceContainer that falls back to the parent provider
 * given at construction. Each public method resolves the user (CvHomeUser), the admin client
 * (CvHomeAdmin) and, for images, CvImageConverter. It then encodes the file and hands the string
 * to the matching CvHomeAdmin upload call. Missing services and upload failures surface as
 * exceptions, so each method either returns true or throws.
 */
using System;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;

namespace ElvaRia.Upload.Components.Controller.Files
{
    public class FileSyncController : IDisposable, IServiceProvider
    {
        #region IDisposable members

        /// <summary>
        /// Owns the container built in the public constructor; it stays null only if the private
        /// constructor is used alone, and GetService then returns null.
        /// </summary>
        ServiceContainer services = null;
        bool disposed = false;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The container is disposed only on the explicit Dispose path, not from the finalizer. Any
        /// exception it throws is swallowed, including the one raised when the container is null.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    try
                    {
                        this.services.Dispose();
                    }
                    catch { }
                }
                this.disposed = true;
            }
        }
        #endregion

        #region IServiceProvider members

        /// <summary>
        /// ServiceContainer answers from its own registrations first and otherwise asks the parent
        /// provider, so services registered upstream are visible here.
        /// </summary>
        public object GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            else
            {
                return null;
            }
        }
        #endregion

        /// <summary>
        /// whether to sync subtitle to library server
        /// </summary>
        public static bool SubtitleSyncEnabled
        {
            // Read straight from application settings on each access; nothing in this class checks
            // it before syncing subtitles.
            get
            {
                return Properties.Settings.Default.SubtitleSyncEnabled;
            }
        }

        #region Constructor

        /// <summary>
        /// Kept private so callers must go through the constructor that supplies a parent provider.
        /// </summary>
        private FileSyncController()
        {
            this.disposed = false;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="parentProvider">This is the service provider to QueueManager,
        /// therefore it should not contain any QueueManager inside it, in order to avoid dead-loop</param>
        public FileSyncController(IServiceProvider parentProvider) : this()
        {
            // The container is seeded with nothing of its own; every service used by the sync
            // methods has to come from the parent provider.
            this.services = new ServiceContainer(parentProvider);
        }

        /// <summary>
        /// Runs only if Dispose was never called; passing false leaves the container untouched.
        /// </summary>
        ~FileSyncController()
        {
            Dispose(false);
        }
        #endregion


        #region public methods

        /// <summary>
        /// sync the cover image from local to library server:
        ///     this method should be called at the local (uploading) machine
        /// </summary>
        /// <param name="recordGuid"></param>
        /// <param name="filePath"></param>
        public bool SyncCoverImageFile(Guid recordGuid, string filePath)
        {
            // Throws before any file is read if the user, admin client or image converter is
            // missing.
            this.VerifyServices();

            ElvaRia.Upload.Components.Conversion.CvImageConverter imageConverter = this.GetService<ElvaRia.Upload.Components.Conversion.CvImageConverter>();
            ElvaRia.Upload.Components.Net.CvHomeAdmin cvHomeAdmin = this.GetService<ElvaRia.Upload.Components.Net.CvHomeAdmin>();
            CvHomeUser cvUser = this.GetService<CvHomeUser>();

            string userName = cvUser.UserName;
            string password = cvUser.Password;
            // The Guid goes through ToUpper before being sent as the record key; the same
            // conversion is used for every key in this class.
            string recordGuidString = recordGuid.ToUpper();
            string strCoverImage = imageConverter.CreateCoverImageBase64String(filePath);


            // post the file
            cvHomeAdmin.SyncLybraryServerUploadCoverImage(userName, password, recordGuidString, strCoverImage);

            // Success is reported without inspecting the upload result, so false is never
            // returned.
            return true;
        }

        /// <summary>
        /// Same flow as SyncCoverImageFile, except the caller's image checksum is passed through to
        /// the V2 upload call.
        /// </summary>
        public bool SyncCoverImageFileV2(Guid recordGuid, string imageChecksum, string filePath)
        {
            this.VerifyServices();

            ElvaRia.Upload.Components.Conversion.CvImageConverter imageConverter = this.GetService<ElvaRia.Upload.Components.Conversion.CvImageConverter>();
            ElvaRia.Upload.Components.Net.CvHomeAdmin cvHomeAdmin = this.GetService<ElvaRia.Upload.Components.Net.CvHomeAdmin>();
            CvHomeUser cvUser = this.GetService<CvHomeUser>();

            string userName = cvUser.UserName;
            string password = cvUser.Password;
            string recordGuidString = recordGuid.ToUpper();
            string strCoverImage = imageConverter.CreateCoverImageBase64String(filePath);


            // post the file
            cvHomeAdmin.SyncLybraryServerUploadCoverImageV2(userName, password, recordGuidString, imageChecksum, strCoverImage);

            return true;
        }

        /// <summary>
        /// sync the video thumbnail file from local to library: 
        ///     this method should be called at the local (uploading machine) 
        /// </summary>
        /// <param name="checksum"></param>
        /// <param name="videoFilePath"></param>
        /// <returns></returns>
        public bool SyncThumbnailFile(Guid checksum, string videoFilePath)
        {
            this.VerifyServices();

            ElvaRia.Upload.Components.Conversion.CvImageConverter imageConverter = this.GetService<ElvaRia.Upload.Components.Conversion.CvImageConverter>();
            ElvaRia.Upload.Components.Net.CvHomeAdmin cvHomeAdmin = this.GetService<ElvaRia.Upload.Components.Net.CvHomeAdmin>();
            CvHomeUser cvUser = this.GetService<CvHomeUser>();

            string userName = cvUser.UserName;
            string password = cvUser.Password;
            string checksumString = checksum.ToUpper();
            // The thumbnail is generated from the video file by the converter, so videoFilePath
            // must point to a video, not an image.
            string base64String = imageConverter.CreateThumbnailImageBase64String(videoFilePath);


            // post the file
            cvHomeAdmin.SyncLybraryServerUploadChapterThumbnail(userName, password, checksumString, base64String);

            return true;
        }

        /// <summary>
        /// sync the resource file from the local machine:
        /// this method should be called at the local (uploading) machine
        /// </summary>
        /// <param name="checksum"></param>
        /// <param name="filePath"></param>
        public bool SyncResourceFile(Guid checksum, string filePath)
        {
            // The image converter is not used here, but VerifyServices still requires it, so a
            // missing converter makes this call fail.
            this.VerifyServices();

            ElvaRia.Upload.Components.Net.CvHomeAdmin cvHomeAdmin = this.GetService<Upload.Components.Net.CvHomeAdmin>();
            CvHomeUser cvUser = this.GetService<CvHomeUser>();

            string checksumString = checksum.ToUpper();
            // Path.GetExtension keeps the leading dot (for example ".pdf") and yields an empty
            // string when the name has no extension.
            string fileExtension = Path.GetExtension(filePath);
            string base64String = this.ConvertToBase64String(filePath);


            // post the file
            cvHomeAdmin.SyncLybraryServerUploadResource(cvUser.UserName, cvUser.Password, checksumString, fileExtension, base64String);

            return true;
        }

        public bool SyncSubtitleFile(Guid checksum, string filePath)
        {
            // Unlike the other sync methods, this one does not call VerifyServices; it checks only
            // the two services it uses, so no image converter is needed.
            CvHomeUser cvUser = this.GetService<CvHomeUser>();
            if (cvUser == null)
            {
                throw new Exception("no user available.");
            }

            ElvaRia.Upload.Components.Net.CvHomeAdmin cvHomeAdmin = this.GetService<Upload.Components.Net.CvHomeAdmin>();
            if (cvHomeAdmin == null)
            {
                throw new Exception("no home admin available.");
            }


            string checksumString = checksum.ToUpper();
            string base64String = this.ConvertToBase64String(filePath);


            // post the file
            cvHomeAdmin.SyncLybraryServerUploadSubtitle(cvUser.UserName, cvUser.Password, checksumString, base64String);

            return true;
        }
        #endregion

        #region private methods

        /// <summary>
        /// Checks run in this order, so with several services missing only the user error is
        /// reported.
        /// </summary>
        private void VerifyServices()
        {
            if (this.GetService<CvHomeUser>() == null)
            {
                throw new Exception("no user available.");
            }
            if (this.GetService<ElvaRia.Upload.Components.Net.CvHomeAdmin>() == null)
            {
                throw new Exception("no home admin available.");
            }
            if (this.GetService<ElvaRia.Upload.Components.Conversion.CvImageConverter>() == null)
            {
                throw new Exception("no image converter available.");
            }
        }

        /// <summary>
        /// Reads the whole file into memory and encodes it in one piece, so the string is about
        /// four thirds of the file size.
        /// </summary>
        private string ConvertToBase64String(string filePath)
        {
            string base64String = string.Empty;
            byte[] bytes = null;
            // FileShare.ReadWrite lets the file be opened even while another process holds it open
            // for writing.
            using (FileStream input = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                // The buffer is sized from the length at open time; the int cast assumes the file
                // fits in one array.
                bytes = new byte[input.Length];
                int numBytesToRead = (int)input.Length;
                int numBytesRead = 0;
                while (numBytesToRead > 0)
                {
                    // Read may return fewer bytes than asked, so the loop advances offset and
                    // remaining count until the length is filled. A zero return ends it early, and
                    // any unfilled tail stays as zero bytes.
                    int n = input.Read(bytes, numBytesRead, numBytesToRead);
                    if (n == 0)
                    {
                        break;
                    }
                    numBytesRead += n;
                    numBytesToRead -= n;
                }
            }
            // Example: a 3-byte file becomes a 4-character string, and an empty file becomes an
            // empty string.
            base64String = System.Convert.ToBase64String(bytes);
            return base64String;
        }
        #endregion
    }
}
