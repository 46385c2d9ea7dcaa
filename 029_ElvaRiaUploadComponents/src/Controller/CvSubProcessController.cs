/*
 * Builds a ProcessStartInfo for a given executable and argument string with a hidden window and no
 * error dialog, for callers that launch child processes.
 */
namespace ElvaRia.Upload.Components.Controller
{
    using System.Diagnostics;

    internal static class CvSubProcessController
    {
        public static ProcessStartInfo GetStandardStartInfo(string filePath, string para)
        {
            ProcessStartInfo info = new ProcessStartInfo(); ;

            info.Arguments = para;
            info.CreateNoWindow = false;
            info.ErrorDialog = false;
            info.FileName = filePath;
            info.WindowStyle = ProcessWindowStyle.Hidden;

            return info;
        }
    }
}
