/*
 * Adapts the shared logger manager to the IWriter interface used across the host. The static
 * constructor sets the log category before first use, and both Write overloads pass on to
 * RecordMessage.
 */
using System;

namespace ElvaRia.Library.DownloadService.Host
{
    using ElvaRiaPackageUtil.Log;

    public class LogWriter : LoggerManager<CvLogger>, IWriter
    {
        static LogWriter()
        {
            LoggerManager<CvLogger>.CategoryName = @"LibraryDownloadServiceHost";
        }

        public void Write(string format, params object[] args)
        {
            // string.Format throws FormatException when the format refers to a missing argument.
            var strMsg = string.Format(format, args);
            RecordMessage(null, strMsg, null);
        }

        public void Write(Exception ex, string msg, string traceCode)
        {
            RecordMessage(ex, msg, traceCode);
        }
    }
}
