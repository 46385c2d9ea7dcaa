using System;
using System.IO;

namespace ElvaRiaPackageUtil.Log
{
    /// <summary>
    /// Logger of the ElvaRiaPackageUtil.Log namespace, writing to &lt;AppBase&gt;\Logs\ElvaRiaPackageUtil\.
    /// </summary>
    public class CvLogger : LoggerBase
    {
        public CvLogger()
        {
            this.DirectoryPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"Logs\ElvaRiaPackageUtil\");
            this.FilePrefix = "ElvaRiaPackageUtilLog";
        }
    }
}
