using System;
using System.IO;
using ElvaRiaPackageUtil.Log;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// The library's own logger, writing to &lt;AppBase&gt;\Logs\ElvaRiaPackageUtil\.
    /// </summary>
    public class CvLogger : LoggerBase
    {
        public CvLogger()
        {
            this.DirectoryPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"Logs\ElvaRiaPackageUtil\");
            this.FilePrefix = "ElvaRiaPackageUtil";
        }
    }

    public class CvLog : LoggerManager<CvLogger>
    {
        static CvLog()
        {
            CategoryName = "ElvaRiaPackageUtil";
        }

        public CvLog()
        {
        }
    }
}
