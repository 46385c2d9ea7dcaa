using System;
using System.IO;
using System.Web;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Cache.Manager
{
    /// <summary>
    /// Logger whose files go under Logs\ElvaRia Wireless in the application base directory, named
    /// with the WirelessManagerLog prefix.
    /// </summary>
    public class CvLogger : LoggerBase
    {
        public CvLogger()
        {
            //
            // Our special directory name
            //
            DirectoryPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"Logs\ElvaRia Wireless\");
            //
            // Our special prefix for this project group
            //
            FilePrefix = "WirelessManagerLog";
        }
    }
}
