using System;
using System.Linq;
using System.Runtime.CompilerServices;

namespace ElvaRia.Upload.Accelerate.Wpf.Helper
{
    /// <summary>
    /// Runs view-model updates on the UI thread of the WPF application without blocking the caller
    /// (callers hold their own locks); where there is no WPF application (no UI thread), the action
    /// runs at once on the caller's thread. WPF is touched only once its assembly is loaded.
    /// </summary>
    internal static class DispatchUtil
    {
        public static void Dispatch(Action action)
        {
            bool wpfLoaded = AppDomain.CurrentDomain.GetAssemblies().Any(a => a.GetName().Name == "PresentationFramework");
            if (!wpfLoaded || !DispatchToApplication(action))
                action();
        }

        /// <summary>
        /// False when there is no application, or the caller is on its UI thread already.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static bool DispatchToApplication(Action action)
        {
            var application = System.Windows.Application.Current;
            if (application == null || application.Dispatcher.CheckAccess())
                return false;
            application.Dispatcher.BeginInvoke(action);
            return true;
        }
    }
}
