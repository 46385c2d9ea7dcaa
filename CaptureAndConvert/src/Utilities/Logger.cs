using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace CaptureAndConvert.Utilities
{
    /// <summary>
    /// The library's log: each text goes to every listener the programs added, stamped with
    /// DirectShowUtils.GetNowTime(). Writes never throw to the caller.
    /// </summary>
    public static class Logger
    {
        private static readonly object _sync = new object();
        private static readonly List<TraceListener> _listeners = new List<TraceListener>();
        private static TextWriterTraceListener _captureLog;

        /// <summary>The text log most recently added.</summary>
        public static TextWriterTraceListener logWriter;

        public static void AddLogFile(TraceListener listener)
        {
            if (listener == null)
                return;
            lock (_sync)
            {
                if (!_listeners.Contains(listener))
                    _listeners.Add(listener);
                if (listener is TextWriterTraceListener)
                    logWriter = (TextWriterTraceListener)listener;
            }
        }

        /// <summary>Flushes and closes the listener and stops writing to it, here and in Trace.Listeners.</summary>
        public static void CloseLogFileAndRemoveFromTraceListener(TraceListener listener)
        {
            if (listener == null)
                return;
            lock (_sync)
            {
                _listeners.Remove(listener);
                if (ReferenceEquals(logWriter, listener))
                    logWriter = LastTextListener();
                if (ReferenceEquals(_captureLog, listener))
                    _captureLog = null;
                try
                {
                    Trace.Listeners.Remove(listener);
                    listener.Flush();
                    listener.Close();
                }
                catch (Exception) { }
            }
        }

        /// <summary>
        /// Opens a new log file (creating its folder) in place of the one this method opened before,
        /// and writes to it from now on.
        /// </summary>
        public static TextWriterTraceListener CreateANewLogFileAndAddToTraceListener(string path)
        {
            string dir = Path.GetDirectoryName(Path.GetFullPath(path));
            if (!String.IsNullOrEmpty(dir) && !Directory.Exists(dir))
                Directory.CreateDirectory(dir);
            Remove247CaptureLogFile();
            TextWriterTraceListener listener = new TextWriterTraceListener(path);
            lock (_sync)
            {
                _captureLog = listener;
            }
            AddLogFile(listener);
            return listener;
        }

        /// <summary>Closes the log file opened by CreateANewLogFileAndAddToTraceListener, if any.</summary>
        public static void Remove247CaptureLogFile()
        {
            TextWriterTraceListener listener;
            lock (_sync)
            {
                listener = _captureLog;
                _captureLog = null;
            }
            CloseLogFileAndRemoveFromTraceListener(listener);
        }

        public static void Log(string msg)
        {
            Write(String.Format("{0} {1}", DirectShowUtils.Instance.GetNowTime(), msg), true);
        }

        /// <summary>Logs with a blank line before the message.</summary>
        public static void LnLog(string msg)
        {
            Write(String.Format("{0}{1} {2}", Environment.NewLine, DirectShowUtils.Instance.GetNowTime(), msg), true);
        }

        /// <summary>Logs with a blank line after the message.</summary>
        public static void LogLn(string msg)
        {
            Write(String.Format("{0} {1}{2}", DirectShowUtils.Instance.GetNowTime(), msg, Environment.NewLine), true);
        }

        /// <summary>Writes the text as it is.</summary>
        public static void WriteLine(string msg)
        {
            Write(msg, false);
        }

        public static void Flush()
        {
            foreach (TraceListener listener in Snapshot())
            {
                try { listener.Flush(); }
                catch (Exception) { }
            }
        }

        private static void Write(string text, bool flush)
        {
            foreach (TraceListener listener in Snapshot())
            {
                try
                {
                    listener.WriteLine(text);
                    if (flush)
                        listener.Flush();
                }
                catch (Exception) { }
            }
        }

        private static TraceListener[] Snapshot()
        {
            lock (_sync)
            {
                return _listeners.ToArray();
            }
        }

        private static TextWriterTraceListener LastTextListener()
        {
            for (int i = _listeners.Count - 1; i >= 0; i--)
                if (_listeners[i] is TextWriterTraceListener)
                    return (TextWriterTraceListener)_listeners[i];
            return null;
        }
    }
}
