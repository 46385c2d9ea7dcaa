/*
 * Logger settings: log files named with a fixed prefix and a day-level timestamp, kept in a Logs
 * subfolder under the application base directory.
 */
using System;
using System.IO;

using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Forms
{
    public class CvLogger : LoggerBase
    {
        public CvLogger()
        {
            DirectoryPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"Logs\ElvaRia Online\Form\");
            this.strLogFileTimeStampFormat = "yyyyMMdd";
            FilePrefix = "HomeFormLog";
        }
    }
}
