using System;

namespace ElvaRia.Wizard.Library
{
    /// <summary>
    /// Shows a one-line status of the running action.
    /// </summary>
    public interface IStatusBarService
    {
        void SetStatus(string status);
    }

    public static class StatusBarServiceExtensions
    {
        /// <summary>
        /// Sets the String.Format status; does nothing when no status bar is registered (null) and
        /// never lets a failure of the status bar stop the caller.
        /// </summary>
        public static void SafeSetStatus(this IStatusBarService statusBar, string format, params object[] args)
        {
            try
            {
                if (statusBar != null) statusBar.SetStatus(args == null || args.Length == 0 ? format : string.Format(format, args));
            }
            catch
            {
            }
        }
    }
}
