/*
 * Measures a video file and records the result through a VideoFileInfoManager taken from the
 * parent provider. AnalyzeVideoFile checks that the file exists and is non-empty, and computes an
 * MD5 only when no checksum is supplied. It reads the frame size with VideoUtility and lowercases
 * the extension. It then stores the assembled VideoFileInfo and returns it. The service container
 * adds its own CvCalculator on top of the parent's services.
 */
using System;
using System.ComponentModel.Design;
using System.IO;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Components.Controller.Files
{
    public class VideoFileInfoController : IDisposable, IServiceProvider
    {
        #region IDisposable members

        private bool disposed = false;
        private ServiceContainer services;

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Disposes the container on both the explicit and the finalizer paths, swallowing any
        /// exception it throws.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    this.services.Dispose();
                }
                catch { }
                this.disposed = true;
            }
        }
        #endregion

        #region IServiceProvider members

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

        #region Constructor and Destructor

        public VideoFileInfoController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            // Registered locally, so this instance's calculator answers before any CvCalculator
            // held by the parent.
            this.services.AddService(typeof(CvCalculator), new CvCalculator());
        }

        ~VideoFileInfoController()
        {
            this.Dispose(false);
        }
        #endregion

        #region public methods

        /// <summary>
        /// analye the video file
        /// </summary>
        /// <param name="filePath"></param>
        /// <param name="checksum"></param>
        /// <returns></returns>
        public VideoFileInfo AnalyzeVideoFile(string filePath, string checksum)
        {
            // Checked first, so a missing manager fails the call before the file is opened or
            // hashed.
            VideoFileInfoManager manager = this.GetService<VideoFileInfoManager>();
            if (manager == null)
            {
                throw new Exception("video info manager is not provided.");
            }

            CvCalculator cvCalculator = this.GetService<CvCalculator>();

            // 1. verify the file path
            if (string.IsNullOrEmpty(filePath))
            {
                throw new Exception("No video file is provided.");
            }

            FileInfo fileInfo = new FileInfo(filePath);
            // A missing file raises FileNotFoundException, while a zero-length file raises a
            // general Exception; both carry the full path.
            if (!fileInfo.Exists)
            {
                throw new FileNotFoundException(string.Format("Cannot find video file: {0}", fileInfo.FullName));
            }
            else if (fileInfo.Length <= 0)
            {
                throw new Exception(string.Format("Video file size is 0: {0}", fileInfo.FullName));
            }

            // 2. get checksum
            string md5 = checksum;
            if (string.IsNullOrEmpty(md5))
            {
                // Hashing reads the whole file, so passing a known checksum avoids that cost. Both
                // null and empty count as not supplied.
                md5 = cvCalculator.MD5CalcFile(filePath);
            }

            // 3. get frame size
            var size = VideoUtility.GetVideoFrameSize(fileInfo.FullName);

            // 4. get extension
            string extension = Path.GetExtension(filePath);
            if (!string.IsNullOrEmpty(extension))
            {
                // Only a non-empty extension is lowercased; a name without one keeps the empty
                // string from Path.GetExtension.
                extension = extension.ToLower();
            }

            // save to database
            VideoFileInfo videoFileInfo = new VideoFileInfo
            {
                Checksum = md5,
                Height = size.Height,
                Width = size.Width,
                Length = fileInfo.Length,
                Extension = extension
            };

            // Saved before returning, so the caller gets the same object that was written to the
            // manager.
            manager.SetVideoFileInfo(videoFileInfo);

            return videoFileInfo;
        }
        #endregion
    }
}
