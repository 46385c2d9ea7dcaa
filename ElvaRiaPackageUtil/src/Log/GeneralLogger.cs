using System;
using System.IO;

namespace ElvaRiaPackageUtil.Log
{
    /// <summary>
    /// A general logger writing to &lt;AppBase&gt;\Logs\.
    /// </summary>
    public class GeneralLogger : LoggerBase
    {
        public GeneralLogger()
        {
            this.DirectoryPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"Logs\");
            this.FilePrefix = "GeneralLog";
        }
    }
}
