/*
 * Sets up the program's log writer: where the log files go and how they are named and
 * time-stamped. It also shares the writer with the CaptureAndConvert library's logger.
 */
using System;
using System.IO;
using ElvaRiaPackageUtil.Log;


namespace CaptureAndConvertUtility
{
    public class CvLogger : LoggerBase
    {
        #region Constructor
        public CvLogger()
            : base()
        {
            this.DirectoryPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"Logs\CaptureAndConvert\");
            this.strLogFileTimeStampFormat = "yyyyMMddHHmmss";
            this.FilePrefix = "CacLog";
            this.AddToTraceListener = true;
        }
        #endregion


        #region Implements Interface Method
        protected override void AssignAdditionalLogWriter()
        {
            base.AssignAdditionalLogWriter();

            try
            {
                // A failure to share the writer is printed to the console rather than thrown, so
                // the rest of logging still goes on.
                CaptureAndConvert.Utilities.Logger.AddLogFile(this.hdlLogWriter);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }
        #endregion
    }
}
