using System;

namespace ElvaRiaPackageUtil.Log
{
    /// <summary>
    /// Static entry to one logger per closed type: LoggerManager&lt;A&gt; and LoggerManager&lt;B&gt;
    /// keep their own category and logger until one Logger is assigned to the other.
    /// </summary>
    public class LoggerManager<T> where T : LoggerBase, new()
    {
        private static readonly object hdlLock = new object();
        private static LoggerBase hdlLogger;

        public static string CategoryName { get; set; }

        public static LoggerBase Logger
        {
            get { return hdlLogger; }
            set
            {
                hdlLogger = value;
                if (value != null)
                    LoggerBase.Logger = value;
            }
        }

        public static void InitializeLogger()
        {
            lock (hdlLock)
            {
                if (hdlLogger == null)
                    hdlLogger = new T();
                LoggerBase.Logger = hdlLogger;
                hdlLogger.OpenLogFile();
            }
        }

        public static void CloseLogger()
        {
            lock (hdlLock)
            {
                if (hdlLogger != null)
                    hdlLogger.CloseLogFile();
            }
        }

        public static void RecordMessage(Exception ex, string message, string traceCode)
        {
            try
            {
                LoggerBase logger = hdlLogger;
                if (logger == null)
                {
                    lock (hdlLock)
                    {
                        if (hdlLogger == null)
                        {
                            hdlLogger = new T();
                            LoggerBase.Logger = hdlLogger;
                        }
                        logger = hdlLogger;
                    }
                }
                logger.WriteRecord(CategoryName, ex, message, traceCode);
            }
            catch (Exception)
            {
                // Logging never throws into the caller, which is usually inside a catch block.
            }
        }
    }
}
