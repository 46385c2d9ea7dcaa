using System;

namespace ElvaRia.Wizard
{
    /// <summary>
    /// Writes the wizard's log: a category and a String.Format message.
    /// </summary>
    public interface ILogger
    {
        void LogMessage(string category, string format, params object[] args);
        void LogWarning(string category, string format, params object[] args);
        void LogError(string category, Exception exception, string format, params object[] args);
    }

    /// <summary>
    /// The Safe* forms do nothing when no logger is registered (null) and never let a failure of
    /// the log stop the caller.
    /// </summary>
    public static class LoggerExtensions
    {
        public static void SafeLogMessage(this ILogger logger, string category, string format, params object[] args)
        {
            try
            {
                if (logger != null) logger.LogMessage(category, format, args);
            }
            catch
            {
            }
        }

        public static void SafeLogWarning(this ILogger logger, string category, string format, params object[] args)
        {
            try
            {
                if (logger != null) logger.LogWarning(category, format, args);
            }
            catch
            {
            }
        }

        public static void SafeLogError(this ILogger logger, string category, Exception exception, string format, params object[] args)
        {
            try
            {
                if (logger != null) logger.LogError(category, exception, format, args);
            }
            catch
            {
            }
        }
    }
}
