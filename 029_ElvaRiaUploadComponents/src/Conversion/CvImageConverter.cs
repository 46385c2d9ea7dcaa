/*
 * Produces JPEG cover images and video thumbnails, either as files or as Base64 strings.
 * Thumbnails take two steps: a bitmap frame is grabbed from the video into a temp file at a chosen
 * stream time, then CvImageProcessor scales that frame into a JPEG. Cover images skip the frame
 * step and scale the source image directly. Temp paths come from a CvTempFileController, taken
 * from the parent service provider when one is given or created locally otherwise, and that choice
 * also decides what Dispose releases.
 */
using System;
using System.ComponentModel.Design;
using System.IO;
using System.Drawing.Imaging;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;


namespace ElvaRia.Upload.Components.Conversion
{
    /// <summary>
    /// <c>CvImageConverter</c> provides a class for converting video to produce an image for describing a video content.
    /// </summary>
    public class CvImageConverter : IDisposable, IServiceProvider
    {
        #region IDisposable Members

        /// <summary>
        /// Guards Dispose(bool) so the release steps run at most once, whether reached through
        /// Dispose or the finalizer.
        /// </summary>
        private bool disposed = false;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                // Without a container the controller was created by this instance, so it is
                // disposed here; with a container only the container is disposed. Errors from
                // either are swallowed.
                if (services == null)
                {
                    try
                    {
                        ctrlTempFile.Dispose();
                    }
                    catch { }
                }
                else
                {
                    try
                    {
                        services.Dispose();
                    }
                    catch { }
                }

                disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Members

        /// <summary>
        /// Returns null when no parent provider was given, because no container exists then.
        /// </summary>
        public object GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }

            return null;
        }

        #endregion

        public CvImageConverter(IServiceProvider parentProvider)
        {
            if (parentProvider != null)
            {
                // The container falls back to the parent provider, so the temp file controller
                // must be registered there; if it is not, construction fails at once rather than
                // at the first image request.
                services = new ServiceContainer(parentProvider);
                ctrlTempFile = this.GetService<CvTempFileController>();
                if (ctrlTempFile == null)
                    throw new Exception("no temp file control is available.");
            }
            else
            {
                ctrlTempFile = new CvTempFileController();
            }    
        }

        ~CvImageConverter()
        {
            Dispose(false);
        }

        #region Consts

        /// <summary>
        /// Target pixel sizes passed to ScaleToJpgImage: covers are 640 by 320 and thumbnails 320
        /// by 240.
        /// </summary>
        private const int COVER_IMAGE_WIDTH = 640;
        private const int COVER_IMAGE_HEIGHT = 320;

        private const int THUMBNAIL_WIDTH = 320;
        private const int THUMBNAIL_HEIGHT = 240;

        // Use the original image at a default stream time of 30 seconds from video start.
        // If this time is longer than the duration of the video, use half of the duration.
        private const double DEFAULT_STREAM_TIME = 30.0;

        /// <summary>
        /// Extracted frames are written as bitmaps and only the scaled results as JPEGs.
        /// </summary>
        private const string FRAME_IMAGE_EXTENSION = ".bmp";
        private const string CACHE_IMAGE_EXTENSION = ".jpg";
        #endregion

        #region Members

        private ElvaRiaPackageUtil.CvTempFileController ctrlTempFile;

        private ServiceContainer services;

        #endregion

        #region Methods

        /// <summary>
        /// Success is judged only by whether the destination file exists after scaling.
        /// </summary>
        public bool CreateCoverImage(string sourceFilePath, string destinationFilePath)
        {
            CvImageProcessor.ScaleToJpgImage(sourceFilePath, destinationFilePath, COVER_IMAGE_WIDTH, COVER_IMAGE_HEIGHT);
            return File.Exists(destinationFilePath);
        }    
        
        public string CreateCoverImageBase64String(string filePath)
        {
            // The temp JPEG is an intermediate whose content is returned as Base64; null means no
            // file was produced.
            string destinationPath = ctrlTempFile.GetTempFile(CACHE_IMAGE_EXTENSION, true);
            if (CreateCoverImage(filePath, destinationPath))
            {
                return CvContentConverter.ConvertFileToBase64String(destinationPath);
            }

            return null;
        }

        public bool CreateThumbnailImage(string sourceVideoFilePath, string thumbnailImageFilePath)
        {
            CvImageProcessor.ScaleToJpgImage(CreateTempFrameImage(sourceVideoFilePath), thumbnailImageFilePath, THUMBNAIL_WIDTH, THUMBNAIL_HEIGHT);
            return File.Exists(thumbnailImageFilePath);
        }

        public bool CreateThumbnailImageForCover(string videoFilePath, string imageFilePath)
        {
            // Same frame extraction as CreateThumbnailImage, but scaled to cover size.
            CvImageProcessor.ScaleToJpgImage(CreateTempFrameImage(videoFilePath), imageFilePath, COVER_IMAGE_WIDTH, COVER_IMAGE_HEIGHT);
            if (File.Exists(imageFilePath))
                return true;

            return false;
        }

        public string CreateThumbnailImageBase64String(string sourceVideoFilePath)
        {
            string destinationPath = ctrlTempFile.GetTempFile(CACHE_IMAGE_EXTENSION, true);
            if (CreateThumbnailImage(sourceVideoFilePath, destinationPath))
            {
                return CvContentConverter.ConvertFileToBase64String(destinationPath);
            }

            return null;
        }

        private string CreateTempFrameImage(string sourceVideoFilePath)
        {
            string frameImageFilePath = ctrlTempFile.GetTempFile(FRAME_IMAGE_EXTENSION, true);

            // The frame time depends on the video's length, for example 30 seconds into a long
            // video.
            double streamTime = GetDefaultStreamTime(sourceVideoFilePath);
            CvImageProcessor.CreateFrameImage(sourceVideoFilePath, frameImageFilePath, streamTime);

            return frameImageFilePath;
        }

        private double GetDefaultStreamTime(string sourceVideoFilePath)
        {
            double streamTime = DEFAULT_STREAM_TIME;
            double duration = 0;

            try
            {
                duration = VideoUtility.GetVideoDuration( sourceVideoFilePath, false );

                // Short videos use their midpoint: 20 seconds gives 10, exactly 30 gives 15, and a
                // zero duration gives 0.
                if (duration <= DEFAULT_STREAM_TIME)
                    streamTime = duration / 2;

                return streamTime;
            }
            catch(Exception e)
            {
                // If the duration cannot be read, the error is logged and the 30-second default is
                // used.
                LoggerManager<CvLogger>.RecordMessage(e, null, "{E76E00DC-8C4F-47cf-A554-E915C0E7BF2A}");
            }

            return streamTime;
        }

        #endregion
    }
}
