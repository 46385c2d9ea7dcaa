/*
 * Sets the category name of the shared LoggerManager<CvLogger> to "HomeComponent" the first time
 * CvLog is used.
 */
using ElvaRiaPackageUtil.Log;
using System.Security.Cryptography;

namespace ElvaRia.Upload.Components
{
    public class CvLog : LoggerManager<CvLogger>
    {
        static CvLog()
        {
            LoggerManager<CvLogger>.CategoryName = "HomeComponent";
        }

        public CvLog()
        {
        }
    }
}
