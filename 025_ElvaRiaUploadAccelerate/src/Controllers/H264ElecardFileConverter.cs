/*
 * Supplies AlternativeFileConverter with a converter from CvMediaConvertFactory that writes into
 * WorkingDirPath. The output is keyed by the source checksum in upper case and placed according to
 * the file's data location. The destination path resolved by the base class is not passed on, so
 * the base class later copies the converter's own output path into the para.
 */
using System;
using System.IO;
using System.ComponentModel.Design;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Conversion;
using ElvaRia.Upload.Accelerate.Extensions;
using ElvaRia.Upload.Components.Controller.Database;

namespace ElvaRia.Upload.Accelerate.Controllers
{
    class H264ElecardFileConverter : AlternativeFileConverter
    {
        bool disposed;

        /// <summary>
        /// Uses only the source path and checksum from the base class, together with WorkingDirPath
        /// and para.FileInfo.Location. The destinationFilePath parameter is not forwarded to the
        /// factory.
        /// </summary>
        override protected CvMediaConvertAlternative CreateAlternativeConverter(FileConversionPara para, string sourceFilePath, string destinationFilePath, Guid checksum)
        {
            string overrideWorkingDirPath = WorkingDirPath;
            DataLocations destinationDataLocation = GetDestinationDataLocation(para);
            CvMediaConvertAlternative alternativeConverter = CvMediaConvertFactory.CreateMediaConvertAlternative(sourceFilePath, 
                WorkingDirPath, checksum.ToUpper(), destinationDataLocation, -1); // -1: no encoder mode of its own, the factory's default encoder
            return alternativeConverter;
        }

        override protected void ProcessFileWhenComplete(CvMediaConvertAlternative converter)
        {
            // do nothing
        }

        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
                disposed = true;
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Must be set before ConvertFile; it is passed to the factory unchanged as the working
        /// folder.
        /// </summary>
        public string WorkingDirPath { get; set; }
        
        public H264ElecardFileConverter(IServiceProvider parentProvider)
            : base(parentProvider)
        {
        }

        ~H264ElecardFileConverter()
        {
            Dispose(false);
        }

        /// <summary>
        /// Assumes para.FileInfo is non-null, which ConvertFile checks before any conversion
        /// starts.
        /// </summary>
        DataLocations GetDestinationDataLocation(FileConversionPara para)
        {
            return para.FileInfo.Location;
        }
    }
}
