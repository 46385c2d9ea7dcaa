/*
 * Supplies the conversion step for an alternative-converter base class. A media-convert
 * alternative is created that writes into WorkingDirPath, with the destination location taken from
 * the parameters' file info. When conversion completes, the output is moved to the requested
 * destination path, if one was given. WorkingDirPath is read each time a converter is created, so
 * set it first.
 */
namespace ElvaRia.Upload.Accelerate.Controllers
{
    using System;
    using ElvaRia.Upload.Components;
    using ElvaRia.Upload.Components.Conversion;
    using ElvaRia.Upload.Components.Controller;
    using ElvaRia.Upload.Components.Controller.Database;
    using System.IO;

    class H264FileConverter : AlternativeFileConverter
    {
        private bool disposed = false;

        protected override CvMediaConvertAlternative CreateAlternativeConverter(FileConversionPara para, string sourceFilePath, string destinationFilePath, Guid checksum)
        {
            string directoryPath = this.WorkingDirPath;
            DataLocations dataLocation = GetDestinationDataLocation(para);

            CvMediaConvertAlternative alt = CvMediaConvertFactory.CreateMediaConvertAlternative(sourceFilePath, directoryPath, checksum.ToUpper(), dataLocation, 3);

            return alt;
        }

        /// <summary>
        /// Tag must hold the FileConversionPara. If the destination path is null or empty, the
        /// output stays where the converter wrote it. File.Move throws if the destination already
        /// exists.
        /// </summary>
        protected override void ProcessFileWhenComplete(CvMediaConvertAlternative converter)
        {
            FileConversionPara para = (FileConversionPara)converter.Tag;
            if (!string.IsNullOrEmpty(para.DestinationFilePath))
            {
                File.Move(converter.DestinationFilePath, para.DestinationFilePath);
            }
        }

        /// <summary>
        /// The flag only records the first call, while base.Dispose runs on every call.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                this.disposed = true;
            }   
            base.Dispose(disposing);
        }

        public string WorkingDirPath
        {
            get;
            set;
        }

        public H264FileConverter(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            
        }

        ~H264FileConverter()
        {
            this.Dispose(false);
        }

        private DataLocations GetDestinationDataLocation(FileConversionPara para)
        {
            return para.FileInfo.Location;
        }
    }
}
