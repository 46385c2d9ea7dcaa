using System;
using System.Diagnostics;

namespace ElvaRia.Wizard
{
    /// <summary>
    /// The wizard's logger: writes each entry to System.Diagnostics.Trace under its category
    /// (listeners come from the application's configuration).
    /// </summary>
    public class TraceLogger : ILogger
    {
        public void LogMessage(string category, string format, params object[] args)
        {
            Trace.WriteLine(string.Format(format, args), category);
        }

        public void LogWarning(string category, string format, params object[] args)
        {
            Trace.WriteLine("Warning: " + string.Format(format, args), category);
        }

        public void LogError(string category, Exception exception, string format, params object[] args)
        {
            Trace.WriteLine("Error: " + string.Format(format, args) + Environment.NewLine + exception, category);
        }
    }
}
