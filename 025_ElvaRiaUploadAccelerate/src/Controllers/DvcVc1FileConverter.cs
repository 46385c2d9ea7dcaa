/*
 * Supplies AlternativeFileConverter with a VC-1 converter from CvMediaConvertFactory, built with
 * the DVD_PAL profile, and needs no extra work after conversion.
 */
using System;
using System.ComponentModel.Design;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components.Conversion;
using ElvaRia.Upload.Accelerate.Extensions;
using ElvaRia.Components.ProfileManager;
using CaptureAndConvert;

namespace ElvaRia.Upload.Accelerate.Controllers
{
    class DvcVc1FileConverter : AlternativeFileConverter
    {
        bool disposed;

        /// <summary>
        /// Passes the base class's resolved source and destination paths straight to the factory.
        /// ExecutableDirPath overrides the converter's own setting only when it is non-empty.
        /// </summary>
        override protected CvMediaConvertAlternative CreateAlternativeConverter(FileConversionPara para,
           string sourceFilePath, string destinationFilePath, Guid checksum)
        {
            CvMediaConvertAlternative vc1Converter = CvMediaConvertFactory.CreateVc1MediaConverterAlternative(sourceFilePath,
                destinationFilePath, ApplicationSource.ElvaRiaUpload, Profiles.DVD_PAL);
            if (!string.IsNullOrEmpty(ExecutableDirPath))
                vc1Converter.ExecutableDirPath = ExecutableDirPath;
            return vc1Converter;
        }

        override protected void ProcessFileWhenComplete(CvMediaConvertAlternative converter)
        {
            // do nothing
        }

        /// <summary>
        /// Only records its own flag. All cleanup of converters and services happens in the base
        /// Dispose.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
                disposed = true;
            }

            base.Dispose(disposing);
        }
        
        public DvcVc1FileConverter(IServiceProvider parentProvider)
            : base(parentProvider)
        {
        }

        ~DvcVc1FileConverter()
        {
            Dispose(false);
        }
    }
}
