/*
 * Checks the running service's Windows identity, folder and file access, database write access and
 * registry permissions, logging progress through CvLogger. AnalzyeFolderPermissions gets the data,
 * cache and database paths from CvNetEx and checks them in that order, so the first failure stops
 * the rest. Each folder check runs TestIoInFolder, which creates the folder if needed, writes,
 * reads back and deletes a probe file. ValidateFilePermissionInFolder then opens each existing
 * file with the required access. Failures surface as exceptions, and AnalzyeFolderPermissions logs
 * them before rethrowing.
 */
using System;
using System.Linq;
using System.IO;
using ElvaRiaPackageUtil;
using ElvaRia.Upload.Components.Controller;
using System.Data.OleDb;
using System.Security.Principal;
using System.Security.Permissions;

namespace ElvaRia.Upload.Components
{
	public static class EnvironmentAnalyst
	{
        /// <summary>
        /// Formats one line per WindowsIdentity property, including the raw token handle value, and
        /// logs them as a single message.
        /// </summary>
        public static void AnalyzeAuthenticationInfo()
        {
            var windowsIdentity = WindowsIdentity.GetCurrent();
            var msg = String.Format(
                "Current identity info:{0}" +
                "Authentication Type: {1}{0}" +
                "Anonymous: {2}{0}" +
                "Authenticated: {3}{0}" +
                "Guest: {4}{0}" +
                "System: {5}{0}" +
                "Name: {6}{0}" +
                "Token: {7}{0}",
                Environment.NewLine,
                windowsIdentity.AuthenticationType,
                windowsIdentity.IsAnonymous,
                windowsIdentity.IsAuthenticated,
                windowsIdentity.IsGuest,
                windowsIdentity.IsSystem,
                windowsIdentity.Name,
                windowsIdentity.Token);
            ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(null, msg, "{E212E1CF-C479-44FA-A284-ED4FAD1E5B1A}");
        }

        /// <summary>
        /// Creates the folder if it is missing, then writes a probe file, confirms it exists, and
        /// reads it back. An empty read throws "cannot write content", and a different text throws
        /// "not consistent". Any such IOException propagates after the probe is deleted.
        /// </summary>
        public static void TestIoInFolder(string dirPath)
        {
            if (!Directory.Exists(dirPath))
            {
                //try to create it
                Directory.CreateDirectory(dirPath);
            }
            // A fresh GUID in the name keeps the probe from landing on an existing file.
            var tempFileName = Guid.NewGuid().ToUpper() + ".tmp";
            var tempFilePath = Path.Combine(dirPath, tempFileName);
            try
            {
                // The time and a second GUID make each run's text unique, so leftover content from
                // an earlier probe cannot pass the comparison.
                var testValue = string.Format("ElvaRia Online IO test at {0} ({1})",
                    DateTime.UtcNow, Guid.NewGuid().ToString());
                using (var fileStream = new FileStream(tempFilePath, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite))
                using (var writer = new StreamWriter(fileStream))
                {
                    writer.Write(testValue);
                }
                DisplayFileCreationResult(tempFilePath);
                using (var fileStream = new FileStream(tempFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                using (var reader = new StreamReader(fileStream))
                {
                    var contentString = reader.ReadToEnd();
                    if (String.IsNullOrEmpty(contentString))
                    {
                        throw new IOException(String.Format("cannot write content to folder {0}", dirPath));
                    }
                    else if (contentString != testValue)
                    {
                        throw new IOException(String.Format("test write content is not consistent at {0}", dirPath));
                    }
                }
            }
            finally
            {
                // Runs even when a check above throws, so no probe file is left behind after a
                // failure.
                CvFileController.DeleteFileIfExists(tempFilePath);


            }
            // Reached only when the round trip succeeded; it confirms the folder still exists.
            DisplayFolderTestResult(dirPath);
        }

        /// <summary>
        /// Opens every top-level file except .tmp files, such as TestIoInFolder's probes, with the
        /// given access. The first file that fails stops the loop and is reported in a wrapping
        /// exception that keeps the original as InnerException. Subfolders are not visited, and a
        /// missing folder makes GetFiles throw.
        /// </summary>
        public static void ValidateFilePermissionInFolder(string dirPath, FileAccess fileAccess)
        {
            DirectoryInfo directoryInfo = new DirectoryInfo(dirPath);
            ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(
                null, String.Format("validating file permission ({0}) in folder {1}...", fileAccess, dirPath),
                "{A7843E77-3AED-4303-B161-59D0246E9C1C}");
            var files = directoryInfo.GetFiles().Where((fi) => !fi.Extension.Equals(".tmp", StringComparison.OrdinalIgnoreCase));
            foreach (var file in files)
            {
                try
                {
                    ValidateFilePermission(file.FullName, fileAccess);
                }
                catch (Exception ex)
                {
                    throw new Exception(String.Format(
                        "ElvaRia Server Service didn't have sufficient permission to {0} the file ({1}). Please either login the service using a user with higher privilege, or add the service's login user to the security tab of the file or file's parent folder.",
                        fileAccess, file.FullName), ex);
                }
            }
        }

        /// <summary>
        /// A ThreadAbortException is not logged here, and the runtime re-raises it at the end of
        /// the catch block. Any other failure is logged with a setup hint and rethrown unchanged.
        /// </summary>
        public static void AnalzyeFolderPermissions()
        {
            try
            {
                string binaryDirPath = null;
                string dbFilePath = null;
                string cacheDirPath = null;
                using (var cvNet = new CvNetEx())
                {
                    binaryDirPath = cvNet.GetLibraryServerDataPath();
                    dbFilePath = cvNet.GetLibraryServerDatabasePath();
                    cacheDirPath = cvNet.GetLibraryServerLocalCachePath();
                    // When no separate local cache path is returned, the binary data folder is
                    // also checked as the cache root.
                    if (String.IsNullOrEmpty(cacheDirPath))
                    {
                        cacheDirPath = binaryDirPath;
                    }
                }
                AnalzyeFolderPermissionsBinaryDirPath(binaryDirPath);
                AnalzyeFolderPermissionsLocalCacheDirPath(cacheDirPath);
                AnalzyeFolderPermissionsDatabaseFileDirPath(dbFilePath);

                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(
                    null, "folder permission test completed.", "{69194E70-F960-4E5B-8099-7F1CC696C1F9}");
            }
            catch(Exception ex)
            {
                if (!(ex is System.Threading.ThreadAbortException))
                {
	                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(
		                ex, "ElvaRia Online Service didn't have sufficient permission to access the library binary data path and/or database file. Please use Windows service console or ElvaRia Publisher->Options->ElvaRia Online to setup the service access permission.",
		                "{D2E6C583-0A8A-4B48-9F99-A470CA26D0D2}");
	                throw;
                }
            }
        }

        public static void AnalzyeFolderPermissionsBinaryDirPath(string binaryDirPath)
        {
            if (String.IsNullOrWhiteSpace(binaryDirPath))
            {
                throw new IOException("Library binary data folder path is missing.");
            }
            if (!new DirectoryInfo(binaryDirPath).Exists)
            {
                throw new DirectoryNotFoundException(
                    String.Format("Cannot find binary data folder at {0}", binaryDirPath));
            }

            TestIoInFolder(binaryDirPath);

            // The trailing separator makes the result a folder path, so Cache\ and its nested
            // paths combine as plain strings.
            string logDirPath = Path.Combine(binaryDirPath, "Logs\\");
            TestIoInFolder(logDirPath);

            ValidateFilePermissionInFolder(logDirPath, FileAccess.ReadWrite);

            TestIoInFolder(Path.Combine(binaryDirPath, "Files\\"));
            TestIoInFolder(Path.Combine(binaryDirPath, "Resources\\"));
            TestIoInFolder(Path.Combine(binaryDirPath, "Subtitles\\"));

            string cacheDirPath = Path.Combine(binaryDirPath, "Cache\\");
            TestIoInFolder(cacheDirPath);
            DisplayFolderTestResult(cacheDirPath);
            ValidateFilePermissionInFolder(cacheDirPath, FileAccess.ReadWrite);

            //common
            string cacheCommonDirPath = Path.Combine(binaryDirPath, "Cache\\Common\\");
            TestIoInFolder(cacheCommonDirPath);
            ValidateFilePermissionInFolder(cacheCommonDirPath, FileAccess.ReadWrite);

            string cacheBrokenDataDirPath = Path.Combine(binaryDirPath, "Cache\\Common\\Broken Data\\");
            TestIoInFolder(cacheBrokenDataDirPath);
            ValidateFilePermissionInFolder(cacheBrokenDataDirPath, FileAccess.ReadWrite);

            string cacheFileSyncDirPath = Path.Combine(binaryDirPath, "Cache\\Common\\File Sync\\");
            TestIoInFolder(cacheFileSyncDirPath);
            ValidateFilePermissionInFolder(cacheFileSyncDirPath, FileAccess.ReadWrite);

            string cacheFileVideoInfoDirPath = Path.Combine(binaryDirPath, "Cache\\Common\\Video File Info\\");
            TestIoInFolder(cacheFileVideoInfoDirPath);
            ValidateFilePermissionInFolder(cacheFileVideoInfoDirPath, FileAccess.ReadWrite);

            string cacheConfigDirPath = Path.Combine(binaryDirPath, "Cache\\Configuration\\");
            TestIoInFolder(cacheConfigDirPath);
            ValidateFilePermissionInFolder(cacheConfigDirPath, FileAccess.ReadWrite);


            using (CvHomeUser cvUser =
                new CvHomeUser())
            {
                if (String.IsNullOrWhiteSpace(cvUser.UserName))
                {
                    throw new Exception("No ElvaRia Online account info is found from the library server. Please run the activation wizard to setup the ElvaRia Online account info.");
                }

                //user's home data
                string userhomeDirPath = Path.Combine(binaryDirPath, "Cache\\" + cvUser.UserName + "\\");
                TestIoInFolder(userhomeDirPath);
                ValidateFilePermissionInFolder(userhomeDirPath, FileAccess.ReadWrite);

                string userHomeDataDirPath = Path.Combine(binaryDirPath, "Cache\\" + cvUser.UserName + "\\CvHomeData\\");
                TestIoInFolder(userHomeDataDirPath);
                ValidateFilePermissionInFolder(userHomeDataDirPath, FileAccess.ReadWrite);
            }
        }

        /// <summary>
        /// The local cache root must exist, because it is not created here. Its Cache folder and
        /// the Converted Files and Home subfolders are created if missing and round-trip tested.
        /// Only Cache itself has its existing files opened read/write.
        /// </summary>
        public static void AnalzyeFolderPermissionsLocalCacheDirPath(string localCacheDirPath)
        {
            if (String.IsNullOrEmpty(localCacheDirPath))
            {
                throw new IOException("Library local cache folder path is missing.");
            }
            if (!Directory.Exists(localCacheDirPath))
            {

                throw new DirectoryNotFoundException(
                    String.Format("Cannot find local cache folder {0}.", localCacheDirPath));
            }
            TestIoInFolder(localCacheDirPath);
            string cacheDirPath = Path.Combine(localCacheDirPath, "Cache\\");
            TestIoInFolder(cacheDirPath);
            DisplayFolderTestResult(cacheDirPath);
            ValidateFilePermissionInFolder(cacheDirPath, FileAccess.ReadWrite);

            //local cache
            TestIoInFolder(Path.Combine(localCacheDirPath, "Cache\\Converted Files\\"));
            TestIoInFolder(Path.Combine(localCacheDirPath, "Cache\\Home\\"));
            TestIoInFolder(Path.Combine(localCacheDirPath, "Cache\\Home\\CoverImages\\"));
            TestIoInFolder(Path.Combine(localCacheDirPath, "Cache\\Home\\Thumbnails\\"));
            TestIoInFolder(Path.Combine(localCacheDirPath, "Cache\\Home\\Media\\"));
        }

        /// <summary>
        /// A missing path, directory or file each throws its own exception type before any I/O.
        /// Then the folder gets a probe-file test, the file is opened read/write, and a real
        /// database update is attempted.
        /// </summary>
        public static void AnalzyeFolderPermissionsDatabaseFileDirPath(string databaseFilePath)
        {
            if (String.IsNullOrEmpty(databaseFilePath))
            {
                throw new IOException("Library database file info is missing.");
            }
            // For a bare file name such as "lib.db", GetDirectoryName returns an empty string,
            // Directory.Exists is false, and the DirectoryNotFoundException below is thrown.
            string dirPath = Path.GetDirectoryName(databaseFilePath);
            if (!Directory.Exists(dirPath))
            {
                throw new DirectoryNotFoundException("Cannot find library database file's directory. " + dirPath);
            }
            if (!File.Exists(databaseFilePath))
            {
                throw new FileNotFoundException("Cannot find library database file. " + databaseFilePath);
            }

            TestIoInFolder(dirPath);
            ValidateFilePermission(databaseFilePath, FileAccess.ReadWrite);

            // Uses TryToDo's defaults: a failing update is retried every 5 seconds for about 60
            // seconds before the last exception propagates.
            ActionExtension.TryToDo(() => ValidateDatabaseAccessPermission(databaseFilePath));
        }

        public static void AnalyzeRegistryPermission()
        {
            AnalyzeRegistryPermission(@"SOFTWARE\ElvaRia\ElvaRia Library");
            AnalyzeRegistryPermission(@"SOFTWARE\ElvaRia\ElvaRia Home");
        }

        /// <summary>
        /// Demand throws a SecurityException when the callers' code access grant lacks full access
        /// to the key path. pathList may hold several paths separated by semicolons.
        /// </summary>
        public static void AnalyzeRegistryPermission(string pathList)
        {
            RegistryPermission registryPermission = new RegistryPermission(RegistryPermissionAccess.AllAccess, pathList);
            registryPermission.Demand();
        }

        /// <summary>
        /// The stream is opened and closed at once, so only the open matters. A missing file or
        /// denied access throws from the FileStream constructor. FileShare.ReadWrite lets the check
        /// succeed while others hold compatible handles.
        /// </summary>
        private static void ValidateFilePermission(string filePath, FileAccess fileAccess)
        {
            using (FileStream fs = new FileStream(filePath, FileMode.Open, fileAccess, FileShare.ReadWrite))
            {
            }
        }

        /// <summary>
        /// Opens an OleDb connection to the file and sets the ServerAutoStart option in CV_Options
        /// to '1'. The write is real, so success proves write access and leaves that option at '1'.
        /// The connection is closed in finally and the Database is disposed by the using block.
        /// </summary>
        private static void ValidateDatabaseAccessPermission(string databaseFilePath)
        {
            var db = new Database()
                {
                    DataSource = databaseFilePath,
                };
            using (db)
            {
                OleDbConnection conn = db.DataConnection;
                try
                {
                    string sql = @"UPDATE CV_Options SET OptionValue = '1' WHERE OptionTitle = 'ServerAutoStart';";
                    conn.Open();
                    using (OleDbCommand cmd = new OleDbCommand(sql, conn))
                    {
                        cmd.ExecuteNonQuery();
                    }
                }
                finally
                {
                    if (conn != null)
                    {
                        conn.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Logs the missing path before throwing, so the log shows which probe file was not
        /// created.
        /// </summary>
        private static void DisplayFileCreationResult(string filePath)
        {
            if (!File.Exists(filePath))
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(
                    null, String.Format("{0} doesn't exist.", filePath), "{4970AE48-C14E-4DA3-ACA5-A187A3F44C76}");
                throw new System.IO.FileNotFoundException("cannot find test file.", filePath);
            }
        }

        /// <summary>
        /// Like DisplayFileCreationResult, but for a folder.
        /// </summary>
        private static void DisplayFolderTestResult(string dirPath)
        {
            if (!Directory.Exists(dirPath))
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(
                    null, String.Format("{0} doesn't exist.", dirPath), "{F6D18D6C-689F-468A-AFF1-886F32614FCB}");
                throw new DirectoryNotFoundException("cannot find test folder. " + dirPath);
            }
        }
    }
}
