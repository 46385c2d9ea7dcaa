/*
 * Creates cover images and chapter thumbnails through one of two back ends, chosen once in the
 * constructor. Native uses the in-process CvImageConverter; Alternative uses
 * CvCaptureAndConvertUtilController and is chosen whenever CaptureAndConvertUtility.exe sits in
 * the executable directory. The public methods check that the source exists, delete any old
 * destination and then dispatch on that choice, so a missing destination afterwards signals
 * failure. Errors are logged, never thrown, apart from thread aborts. Two private helpers measure
 * a video's aspect ratio, one through a temporary frame file whose controller the editor creates
 * on demand and releases in Dispose.
 */
using System;
using ElvaRiaPackageUtil;
using ElvaRia.Upload.Components.Conversion;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Forms.Controller
{
    class CvImageEditor : IDisposable
    {
        //====================================================================//
        // Private const fields
        //====================================================================//
        const string FRAME_IMAGE_EXTENSION = ".bmp";
        const string CACHE_IMAGE_EXTENSION = ".jpg";



        //====================================================================//
        // Definitions
        //====================================================================//
        enum CreationMethod
        {
            /// <summary>
            /// The numeric values matter only for the dispatch in CreateCoverImage and
            /// CreateThumbnailImage, where any value other than Alternative runs Native.
            /// </summary>
            Native = 1,
            Alternative = 2
        }



        //====================================================================//
        // Class/object properties
        //====================================================================//
        private bool blDisposed;
        /// <summary>
        /// Chosen by SetCreationMethod; stays Native if that check fails.
        /// </summary>
        private CreationMethod intMethod;
        /// <summary>
        /// Created lazily by AlternativeGetVideoAspectRatio and owned by this editor, which
        /// disposes it.
        /// </summary>
        private CvTempFileController ctrlTempFile;

        public bool Disposed
        {
            get
            {
                return this.blDisposed;
            }
        }


        //====================================================================//
        // Constructor and Destructor
        //====================================================================//
        internal CvImageEditor()
        {
            this.blDisposed = false;
            this.intMethod = CreationMethod.Native;
            this.ctrlTempFile = null;

            // Must run after the fields are set, since it overwrites intMethod; a failed file
            // check is logged and leaves the Native default.
            this.SetCreationMethod();
        }


        //====================================================================//
        // Dispose Methods
        //====================================================================//
        protected virtual void Dispose(bool blDisposing)
        {
            if (!this.blDisposed)
            {
                // The temp-file controller exists only if an aspect ratio was measured the
                // alternative way.
                if (this.ctrlTempFile != null)
                {
                    this.ctrlTempFile.Dispose();
                }

                // A full garbage collection is forced on the first disposal only; later calls skip
                // this block.
                GC.Collect();
            }

            // Set outside the check, so repeat calls simply skip the cleanup.
            this.blDisposed = true;
        }
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }


        //====================================================================//
        // Class/object methods
        //====================================================================//
        public void CreateCoverImage(string lpStrSrcImageFilePath, string lpStrDesImageFilePath)
        {
            try
            {
                //================================================================//
                // Verify the source image file
                //================================================================//
                if (System.IO.File.Exists(lpStrSrcImageFilePath) == false)
                {
                    // A missing source is logged and the method returns before deleting, so any
                    // existing destination image is left in place.
                    LoggerManager<CvLogger>.RecordMessage(null, string.Format("Cannot find the source image file. File: {0}", lpStrSrcImageFilePath), "{C1F961A5-4CDE-4667-947C-0F7D1899DE0D}");
                    return;
                }

                //================================================================//
                // Delete the existing destination file
                //================================================================//
                CvFileController.DeleteFileIfExists(lpStrDesImageFilePath);



                // The old destination is deleted just before this, so a failed creation leaves no
                // file at all; CvLocalImageManager tests File.Exists afterwards to report success.
                if (this.intMethod == CreationMethod.Native)
                {
                    this.NativeCreateCoverImage(lpStrSrcImageFilePath, lpStrDesImageFilePath);
                }
                else if (this.intMethod == CreationMethod.Alternative)
                {
                    this.AlternativeCreateCoverImage(lpStrSrcImageFilePath, lpStrDesImageFilePath);
                }
                else
                {
                    // Reached only if intMethod holds a value outside the enum; Native is the
                    // fallback.
                    this.NativeCreateCoverImage(lpStrSrcImageFilePath, lpStrDesImageFilePath);
                }
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{B076A86B-A858-437f-B80A-29BABB8332C8}");
            }
        }
        internal void CreateThumbnailImage(string lpStrSrcVideoFilePath, string lpStrDesImageFilePath)
        {
            try
            {
                //================================================================//
                // Verify the source image file
                //================================================================//
                if (System.IO.File.Exists(lpStrSrcVideoFilePath) == false)
                {
                    // Same rule as for covers: a missing source logs both paths and leaves the
                    // destination untouched.
                    LoggerManager<CvLogger>.RecordMessage(null, string.Format("Cannot find the source file to create thumbnail image. Source: {0}; Destination: {1}", lpStrSrcVideoFilePath, lpStrDesImageFilePath), "{FDC1D959-5EA4-4edf-A038-7FFB316EBD32}");
                    return;
                }



                //================================================================//
                // Delete the existing destination file
                //================================================================//
                CvFileController.DeleteFileIfExists(lpStrDesImageFilePath);



                // As with covers, the destination was deleted just before, so a failed capture
                // leaves no thumbnail behind.
                if (this.intMethod == CreationMethod.Native)
                {
                    this.NativeCreateThumbnailImage(lpStrSrcVideoFilePath, lpStrDesImageFilePath);
                }
                else if (this.intMethod == CreationMethod.Alternative)
                {
                    this.AlternativeCreateThumbnailImage(lpStrSrcVideoFilePath, lpStrDesImageFilePath);
                }
                else
                {
                    this.NativeCreateThumbnailImage(lpStrSrcVideoFilePath, lpStrDesImageFilePath);
                }
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{8C995267-F3EB-42f1-8C12-AA9572AB1F0F}");
            }
        }



        private void NativeCreateCoverImage(string lpStrSrcImageFilePath, string lpStrDesImageFilePath)
        {
            try
            {
                // A new converter is made and disposed for every image, so no converter state
                // carries over between calls.
                using (var objImageConverter = new CvImageConverter(null))
                {
                    objImageConverter.CreateCoverImage(lpStrSrcImageFilePath, lpStrDesImageFilePath);
                }
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{1602C08A-F79A-4ea7-9786-05A6CF52F997}");
            }
        }

        private void AlternativeCreateCoverImage(string lpStrSrcImageFilePath, string lpStrDesImageFilePath)
        {
            try
            {
                // The utility controller is likewise created and disposed per call.
                using (var ctrlCaptureAndConvertUtil = new ElvaRia.Upload.Components.Controller.CvCaptureAndConvertUtilController())
                {
                    ctrlCaptureAndConvertUtil.CreateCoverImage(lpStrSrcImageFilePath, lpStrDesImageFilePath);
                }
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{53F68EA2-EA72-48f8-B86A-8D2021D9D035}");
            }
        }



        private void NativeCreateThumbnailImage(string lpStrSrcVideoFilePath, string lpStrDesImageFilePath)
        {
            try
            {
                using (var objImageConverter = new CvImageConverter(null))
                {
                    objImageConverter.CreateThumbnailImage(lpStrSrcVideoFilePath, lpStrDesImageFilePath);
                }
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{6099B966-196D-4182-AFBB-FF4C97A700D3}");
            }
        }

        private void AlternativeCreateThumbnailImage(string lpStrSrcVideoFilePath, string lpStrDesImageFilePath)
        {
            try
            {
                using (var ctrlCaptureAndConvertUtil = new ElvaRia.Upload.Components.Controller.CvCaptureAndConvertUtilController())
                {
                    ctrlCaptureAndConvertUtil.CreateThumbnailImage(lpStrSrcVideoFilePath, lpStrDesImageFilePath);
                }
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{7FD4F2DD-0A13-4348-8037-16B049D4D9A9}");
            }
        }



        private double NativeGetVideoAspectRatio(string lpStrVideoFilePath)
        {
            // -1 marks failure; any ratio CvCalculator returns is passed through unchanged.
            double dblVideoRatio = -1;
            


            try
            {
                using (CvCalculator objCalculator = new CvCalculator())
                {
                    dblVideoRatio = objCalculator.CalculateVideoAspectRatio(lpStrVideoFilePath);
                }

                return dblVideoRatio;
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{5BE3BFD5-5C72-4091-B88C-E5D6ECE5EDB2}");
                return -1;
            }
        }

        private double AlternativeGetVideoAspectRatio(string lpStrVideoFilePath)
        {
            // Starts at 0, which is returned when the frame image has zero height, while -1 is
            // kept for exceptions, so the two cases stay apart.
            double dblVideoRatio = 0;
            string strTempFilePath = string.Empty;

            try
            {
                if (this.ctrlTempFile == null)
                {
                    ctrlTempFile = new CvTempFileController();
                }

                // The frame goes to a fresh temporary .bmp file from the editor's temp-file
                // controller.
                strTempFilePath = this.ctrlTempFile.GetTempFile(FRAME_IMAGE_EXTENSION, true);

                // Always uses the alternative back end, whatever intMethod says; if no frame is
                // written, Image.FromFile below throws and the method returns -1.
                this.AlternativeCreateThumbnailImage(lpStrVideoFilePath, strTempFilePath);

                // The using block disposes the image, which releases the lock Image.FromFile keeps
                // on the temp file.
                using (System.Drawing.Image imgTemp = System.Drawing.Image.FromFile(strTempFilePath))
                {
                    if (imgTemp != null)
                    {
                        if (imgTemp.Height > 0)
                        {
                            // Multiplying by 1.0 forces floating-point division: a 1280 x 720
                            // frame gives 1.777..., whereas integer division would give 1.
                            dblVideoRatio = (imgTemp.Width * 1.0) / imgTemp.Height;
                        }
                    }
                }

                return dblVideoRatio;
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{17DFD535-6BB9-4b06-AF9F-CEEC86D56218}");
                return -1;
            }
        }



        private void SetCreationMethod()
        {
            try
            {
                // Only the file's presence decides; nothing here starts or tests the utility.
                if (System.IO.File.Exists(System.IO.Path.Combine(CvState.ExecutableDirPath, "CaptureAndConvertUtility.exe")))
                {
                    this.intMethod = CreationMethod.Alternative;
                }
                else
                {
                    this.intMethod = CreationMethod.Native;
                }
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{15FB38BE-59D3-4c20-9081-29865D1B4753}");
            }
        }
    }
}
