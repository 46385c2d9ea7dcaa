using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;

namespace ElvaRiaPackageUtil.Log
{
    /// <summary>
    /// A log file writer. The file is DirectoryPath + FilePrefix + the start time formatted with
    /// strLogFileTimeStampFormat + ".log", opened for append and shared for reading and writing.
    /// </summary>
    public class LoggerBase : Component
    {
        private static LoggerBase hdlCurrentLogger;

        protected string strLogFileTimeStampFormat = "yyyyMMdd";
        protected TextWriterTraceListener hdlLogWriter;

        private readonly DateTime dtStartTime = DateTime.Now;
        private readonly object hdlLock = new object();
        private string strDirectoryPath = string.Empty;
        private string strFilePrefix = string.Empty;

        public LoggerBase()
        {
        }

        /// <summary>
        /// The logger most recently set up or assigned by any LoggerManager.
        /// </summary>
        public static LoggerBase Logger
        {
            get { return hdlCurrentLogger; }
            internal set { hdlCurrentLogger = value; }
        }

        public string DirectoryPath
        {
            get { return strDirectoryPath; }
            set { strDirectoryPath = value; ReopenLogFile(); }
        }

        public string FilePrefix
        {
            get { return strFilePrefix; }
            set { strFilePrefix = value; ReopenLogFile(); }
        }

        public bool AddToTraceListener { get; set; }

        public string LogFilePath
        {
            get
            {
                string dir = strDirectoryPath ?? string.Empty;
                if (dir.Length > 0 && !dir.EndsWith("\\") && !dir.EndsWith("/"))
                    dir += Path.DirectorySeparatorChar;
                return dir + strFilePrefix + dtStartTime.ToString(strLogFileTimeStampFormat) + ".log";
            }
        }

        public static void RecordMessage(Exception ex)
        {
            RecordMessage(ex, null, null);
        }

        public static void RecordMessage(Exception ex, string message, string traceCode)
        {
            LoggerBase logger = hdlCurrentLogger;
            if (logger != null)
                logger.WriteRecord(null, ex, message, traceCode);
        }

        /// <summary>
        /// Runs once the log writer is open; subclasses hand the writer on from here.
        /// </summary>
        protected virtual void AssignAdditionalLogWriter()
        {
        }

        internal bool IsOpen
        {
            get { return hdlLogWriter != null; }
        }

        internal void OpenLogFile()
        {
            lock (hdlLock)
            {
                if (hdlLogWriter != null)
                    return;
                if (!string.IsNullOrEmpty(strDirectoryPath))
                    Directory.CreateDirectory(strDirectoryPath);
                FileStream fs = new FileStream(LogFilePath, FileMode.Append, FileAccess.Write, FileShare.ReadWrite | FileShare.Delete);
                StreamWriter sw = new StreamWriter(fs) { AutoFlush = true };
                hdlLogWriter = new TextWriterTraceListener(sw, strFilePrefix);
                if (AddToTraceListener)
                    Trace.Listeners.Add(hdlLogWriter);
            }
            AssignAdditionalLogWriter();
        }

        internal void CloseLogFile()
        {
            lock (hdlLock)
            {
                if (hdlLogWriter == null)
                    return;
                Trace.Listeners.Remove(hdlLogWriter);
                hdlLogWriter.Flush();
                hdlLogWriter.Close();
                hdlLogWriter = null;
            }
        }

        private void ReopenLogFile()
        {
            if (hdlLogWriter == null)
                return;
            CloseLogFile();
            try { OpenLogFile(); }
            catch (Exception) { }
        }

        internal void WriteRecord(string category, Exception ex, string message, string traceCode)
        {
            try
            {
                lock (hdlLock)
                {
                    if (hdlLogWriter == null)
                        OpenLogFile();
                    TextWriterTraceListener writer = hdlLogWriter;
                    writer.WriteLine(string.Format("[{0:yyyy-MM-dd HH:mm:ss.fff}] [{1}] [{2}] {3}",
                        DateTime.Now, category, traceCode, message));
                    for (Exception e = ex; e != null; e = e.InnerException)
                    {
                        writer.WriteLine(string.Format("{0}{1}: {2}", e == ex ? "  " : "  Inner: ", e.GetType().FullName, e.Message));
                        if (e.StackTrace != null)
                            writer.WriteLine(e.StackTrace);
                    }
                    writer.Flush();
                }
            }
            catch (Exception)
            {
                // Logging never throws into the caller, which is usually inside a catch block.
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
                CloseLogFile();
            base.Dispose(disposing);
        }
    }
}
