/*
 * Sends all logging for the local cache manager to one LoggerManager logger whose files go in a
 * Logs folder beside the application. The static constructor sets the category and initializes
 * that logger before Log or CloseLoggers first runs. It then assigns the same logger instance to
 * the upload components' logger and the package utility's logger, so their messages land in the
 * same log.
 */
#region Using Directives

using System;
using System.IO;
using ElvaRiaPackageUtil.Log;

#endregion

namespace ElvaRia.LocalCache.Manager.Controllers
{
    public class Logger
    {

        static Logger()
        {
            LoggerManager<LocalCacheManagerBaseLogger>.CategoryName = "LocalCache Manager";
            LoggerManager<LocalCacheManagerBaseLogger>.InitializeLogger();

            ElvaRia.Upload.Components.CvLog previousCvLog = new ElvaRia.Upload.Components.CvLog();
            ElvaRiaPackageUtil.CvLog cvLog = new ElvaRiaPackageUtil.CvLog();
            LoggerManager<ElvaRia.Upload.Components.CvLogger>.Logger = LoggerManager<LocalCacheManagerBaseLogger>.Logger;
            LoggerManager<ElvaRiaPackageUtil.CvLogger>.Logger = LoggerManager<LocalCacheManagerBaseLogger>.Logger;
        }

        /// <summary>
        /// Forwards the exception, the message and the trace code unchanged to the shared logger.
        /// </summary>
        public static void Log(System.Exception ex, string message,
            string uniqueTraceCode)
        {
            LoggerManager<LocalCacheManagerBaseLogger>.RecordMessage(ex, message, uniqueTraceCode);
        }

        /// <summary>
        /// Closes only the local cache manager logger, which the other two logger slots also point
        /// to.
        /// </summary>
        public static void CloseLoggers()
        {
            LoggerManager<LocalCacheManagerBaseLogger>.CloseLogger();
        }
    }


    /// <summary>
    /// Fixes the folder and the file name prefix used for the log files.
    /// </summary>
    public class LocalCacheManagerBaseLogger : LoggerBase
    {
        public LocalCacheManagerBaseLogger()
        {
            // With a base directory of C:\App\, this gives C:\App\Logs\ElvaRia LocalCache
            // Manager\, with a trailing separator.
            DirectoryPath = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, String.Format("{0}{1}\\", "Logs\\", "ElvaRia LocalCache Manager"));
            FilePrefix = "RenteRelLog";
        }
    }

}
