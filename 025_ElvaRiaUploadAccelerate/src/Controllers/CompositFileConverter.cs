/*
 * Tries a list of file converters in order on the same FileConversionPara and stops at the first
 * one that leaves an existing destination file. Before each attempt the para's destination, state
 * and percentage are reset, so a converter never sees a failed predecessor's result. If no
 * converter produces a file, the call returns normally and the para holds whatever the last
 * converter left. An exception from any converter propagates at once and the remaining converters
 * are not tried.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.ComponentModel.Design;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components.Conversion;

namespace ElvaRia.Upload.Accelerate.Controllers
{
    class CompositFileConverter : IDisposable, IServiceProvider, ElvaRia.Upload.Accelerate.IFileConverter
    {
        /// <summary>
        /// Makes repeated Dispose calls, including the one from the finalizer, do nothing.
        /// </summary>
        bool disposed;
        ServiceContainer services;

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposed)
                return;

            try
            {
                services.Dispose();
            }
            catch
            {
            }

            disposed = true;
        }

        #endregion

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }

        #endregion

        #region IFileConvert Members

        void IFileConverter.ConvertFile(FileConversionPara para)
        {
            if (para.FileInfo == null)
                throw new ArgumentException("no file info is provided.");

            ConvertSourceToDestination(para);
        }

        #endregion

        /// <summary>
        /// Must be set and non-empty before ConvertFile, or ConvertSourceToDestination throws
        /// ArgumentException. The list order is the order in which the converters are tried.
        /// </summary>
        public List<IFileConverter> Converters { get; set; }

        public CompositFileConverter(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        ~CompositFileConverter()
        {
            Dispose(false);
        }

        /// <summary>
        /// A null or empty path counts as no result, the same as a path whose file does not exist.
        /// </summary>
        bool IsFileValid(string filePath)
        {
            return !string.IsNullOrEmpty(filePath) &&
                File.Exists(filePath);
        }

        void ConvertSourceToDestination(FileConversionPara para)
        {
            if (Converters == null || Converters.Count <= 0)
                throw new ArgumentException("no converter is available.");
            
            string destinationFilePath = null;

            foreach (IFileConverter converter in Converters)
            {
                // reset para 
                para.DestinationFilePath = null;
                para.ProgressInfo.ConversionState = FileConversionStates.Unstarted;
                para.ProgressInfo.Percentage = 0;

                // perform file conversion
                converter.ConvertFile(para);

                // Reads the path each converter wrote back into the para, creating its parent
                // folder if missing.
                destinationFilePath = GetDestinationFilePath(para);

                if (IsFileValid(destinationFilePath))
                    break;
            }
        }

        string GetDestinationFilePath(FileConversionPara para)
        {
            if (string.IsNullOrEmpty(para.DestinationFilePath))
                return null;

            // create destination parent directory

            string parentDirPath = Path.GetDirectoryName(para.DestinationFilePath);
            if (!Directory.Exists(parentDirPath))
                Directory.CreateDirectory(parentDirPath);

            return para.DestinationFilePath;
        }
    }
}
