/*
 * Removes Home service log files from the Logs folder next to an installed service executable.
 * GetLogDirPath locates that folder. Update then deletes the files whose names contain one of
 * three Home log names, and after that the Home subfolder of Logs. Any exception is caught and
 * dropped.
 */
using System;
using System.IO;
using ElvaRia.Upload.Components;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload
{
    class LogFileCleaner : CvServiceProvider, IServiceUpdater
    {
        #region Service Names
        private const string HOME_SERVICE_NAME = "ElvaRia Home Service";
        private const string UPLOAD_SERVICE_NAME = "ElvaRia Online Upload Service";
        #endregion

        #region IServiceUpdater 成员

        public void Update()
        {
            try
            {
                // directory
                string logDirPath = this.GetLogDirPath();
                // When no executable is found, or no Logs folder exists beside it, there is
                // nothing to clean.
                if (string.IsNullOrEmpty(logDirPath) || !Directory.Exists(logDirPath))
                {
                    return;
                }

                // select all the log files for conversion, general, and upload
                DirectoryInfo logDir = new DirectoryInfo(logDirPath);
                this.DeleteSimilarFiles(logDir, "ElvaRiaHomeConversionLog");
                this.DeleteSimilarFiles(logDir, "ElvaRiaHomeGeneralLog");
                this.DeleteSimilarFiles(logDir, "ElvaRiaHomeUploadLog");

                // delete logs folder in ElvaRia home, for there is no log files now
                string homeLogDirPath = String.Format("{0}ElvaRia Home Service\\", logDirPath);
                // The subfolder name is the same text as HOME_SERVICE_NAME; logDirPath already
                // ends with a backslash.
                CvFileController.DeleteDirectoryIfExists(homeLogDirPath);
            }
            catch (Exception)
            {
            }
        }

        private string GetLogDirPath()
        {
            CvNetEx netEx = this.GetServiceInType<CvNetEx>();

            string serviceExeFilePath = null;
            if (string.IsNullOrEmpty(serviceExeFilePath))
            {
                // The Home service's executable path is used when it is known; the Upload service
                // is queried only when that lookup returns nothing.
                string homeExePath = netEx.GetServiceExecutableFilePath(HOME_SERVICE_NAME);
                if (!string.IsNullOrEmpty(homeExePath))
                {
                    serviceExeFilePath = homeExePath;
                }
            }

            if (string.IsNullOrEmpty(serviceExeFilePath))
            {
                string uploadExePath = netEx.GetServiceExecutableFilePath(UPLOAD_SERVICE_NAME);
                if (!string.IsNullOrEmpty(uploadExePath))
                {
                    serviceExeFilePath = uploadExePath;
                }
            }

            if (!string.IsNullOrEmpty(serviceExeFilePath))
            {
                // should be {ServiceCachedDir}\ServiceExecutable.exe => {ServiceCachedDir}\Logs\
                string serviceExeDir = Path.GetDirectoryName(serviceExeFilePath);
                // For example, C:\Svc\Home.exe gives C:\Svc\Logs\; GetDirectoryName drops the
                // trailing separator, so the format adds it back.
                string logDirPath = string.Format("{0}\\{1}", serviceExeDir, "Logs\\");

                return logDirPath;
            }

            return null;
        }

        private void DeleteSimilarFiles(DirectoryInfo dirInfo, string fileNamePattern)
        {
            // The pattern wraps the name in wildcards, so ElvaRiaHomeGeneralLog matches a file
            // such as Old_ElvaRiaHomeGeneralLog.txt; only files directly in the folder are
            // matched.
            FileInfo[] fileList = dirInfo.GetFiles(String.Format("*{0}*", fileNamePattern));
            foreach (FileInfo file in fileList)
            {
                CvFileController.DeleteFileIfExists(file.FullName);
            }
        }

        #endregion
    }
}
