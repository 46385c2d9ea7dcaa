/*
 * Implements IWriter on top of the ElvaRiaPackageUtil logger. The constructor sets up one logger
 * with this client's file prefix and shares it with a second LoggerManager, and both Write
 * overloads record through it.
 */
namespace ElvaRia.Library.DownloadService.Client
{
    using System;
    using ElvaRia.Upload.Components;

    /// <summary>
    /// Represents a log writer controller.
    /// </summary>
    /// <threadsafety static="true" instance="false"/>
    internal class LogWriter : IWriter
    {
        /// <summary>
        /// Initializes a new instance of the LogWriter class.
        /// </summary>
        public LogWriter()
        {
            CvLog log1 = new CvLog();
            ElvaRiaPackageUtil.CvLog log2 = new ElvaRiaPackageUtil.CvLog();
            // Initialization comes before the FilePrefix assignment, which configures the logger
            // reached through Logger.
            ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.InitializeLogger();
            ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.Logger.FilePrefix = "ElvaRia.Library.DownloadService.Client.Log";

            // Points the LoggerManager for the unqualified CvLogger type at the same logger
            // instance, so both managers write through one logger.
            ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.Logger =
                ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.Logger;
        }

        #region IWriter Members

        /// <summary>
        /// Uses string.Format, so a format whose placeholders don't match args throws
        /// FormatException; the text is recorded with no exception and no trace code.
        /// </summary>
        public void Write(string format, params object[] args)
        {
            string msg = string.Format(format, args);
            ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(null, msg, null);
        }

        /// <summary>
        /// Passes all three values through unchanged; callers in this client pass a distinct trace
        /// code string at each call site.
        /// </summary>
        public void Write(Exception ex, string msg, string traceCode)
        {
            ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(ex, msg, traceCode);
        }

        #endregion
    }
}
