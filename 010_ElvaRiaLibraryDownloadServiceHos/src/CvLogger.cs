namespace ElvaRia.Library.DownloadService.Host
{
    using ElvaRiaPackageUtil.Log;
    using System;
    using System.IO;


    public class CvLogger : LoggerBase
    {
        /// <summary>
        /// Path is &lt;base&gt;\Logs\ElvaRia Download Service Host. The timestamp format has day
        /// resolution only.
        /// </summary>
        public CvLogger()
            : base()
        {
            base.DirectoryPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, string.Format("{0}\\ElvaRia Download Service Host", "Logs\\"));
            this.strLogFileTimeStampFormat = @"yyyyMMdd";
            this.FilePrefix = @"LibraryDownloadServiceHost";
        }
    }
}
