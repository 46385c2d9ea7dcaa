/*
 * Declares logging of formatted messages and of exceptions with a trace code.
 */
using System;

namespace ElvaRia.Library.DownloadService
{
    public interface IWriter
    {
        void Write(string format, params object[] args);
        void Write(Exception ex, string msg, string traceCode);
    }
}
