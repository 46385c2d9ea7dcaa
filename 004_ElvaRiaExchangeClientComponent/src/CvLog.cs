using System;
using System.IO;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Exchange.Client.Component
{
    /// <summary>
    /// Logger for Exchange.Client.Component.
    /// </summary>
    public class CvLog : LoggerManager<CvLogger>
    {
        static CvLog()
        {
            // Runs once, before the first use of CvLog, so every record carries this category.
            CategoryName = "Exchange Client Component";
        }
    }

    /// <summary>
    /// ElvaRia logger.
    /// </summary>
    public class CvLogger : LoggerBase
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="CvLogger" /> class.
        /// </summary>
        public CvLogger()
        {
            // The path is resolved under the application's base directory, not the current working
            // directory.
            this.DirectoryPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"Logs\ElvaRia Utility\Exchange.Client.Component\");
            // The date stamp gives one log file per day.
            this.strLogFileTimeStampFormat = "yyyyMMdd";
            this.FilePrefix = "ExchangeClientComponentLog";
        }
    }
}
