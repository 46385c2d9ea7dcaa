/*
 * Keeps one shared instance, created when the class is first used. Its constructor reads the
 * library server paths, creates the home user and license objects, and loads a
 * keep-converted-files flag from the registry. Every static property reads from that instance, so
 * paths and users stay fixed until ResetState disposes it and builds another. AllowReconvert and
 * AllowResync read the registry on each call. IsLibraryServer asks once per instance and caches
 * the answer.
 */
using System;
using Microsoft.Win32;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRiaPackageUtil;
using System.IO;
using System.Reflection;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Forms
{
    internal class CvState : IDisposable
    {
        #region Members
        /// <summary>
        /// Built by the static field initializer; ResetState is the only code here that replaces
        /// it.
        /// </summary>
        private static CvState hdlCntState = new CvState();
        private bool disposed = false;
        private bool keepConvertedFile = false;
        private string strDbFilePath = null;
        private string strBiDirPath = null;
        private string strCacheDirPath = null;
        private string strExeDirPath = null;
        /// <summary>
        /// Null until IsLibraryServer is first read; after that it holds the answer for the life of
        /// this instance.
        /// </summary>
        private bool? libraryServerInstalled;
	    private DataLocations defaultOnlineLocation;
        // Objects
        private CvHomeUser hdlHomeUser;
        private CvLicense hdlLibraryUser;
        #endregion
        public static string ExecutableDirPath
        {
            get { return hdlCntState.strExeDirPath; }
        }

        public static string BinaryDataDirPath
        {
            get { return hdlCntState.strBiDirPath; }
        }

        public static string CacheDataDirPath
        {
            get { return hdlCntState.strCacheDirPath; }
        }

        public static string DatabaseFilePath
        {
            get { return hdlCntState.strDbFilePath; }
        }

        public static CvHomeUser HomeUser
        {
            get { return hdlCntState.hdlHomeUser; }
        }

        public static CvLicense LibraryUser
        {
            get { return hdlCntState.hdlLibraryUser; }
        }

        public static bool AllowReconvert
        {
            // The registry value must be above 0. A missing value is created as 0 and a read
            // failure gives -1, so both mean false.
            get { return hdlCntState.GetHomeKeyIntValue("AllowReconvert", true) > 0; }
        }

        public static bool AllowResync
        {
            get { return hdlCntState.GetHomeKeyIntValue("AllowResync", true) > 0; }
        }

        public static bool IsLibraryServer
        {
            get
            {
                // Verify whether it is library Server
                if (!hdlCntState.libraryServerInstalled.HasValue)
                {
                    using (var hdlCvNetEx = new CvNetEx())
                    {
                        hdlCntState.libraryServerInstalled = hdlCvNetEx.IsLocalLibraryServer();
                    }
                }

                return hdlCntState.libraryServerInstalled == true;
            }
        }

        public static bool KeepConvertedFile
        {
            get { return hdlCntState.keepConvertedFile; }
        }

        public static DataLocations DefaultOnlineLocation
        {
            get { return hdlCntState.defaultOnlineLocation; }
        }
        #region Initialization

        private CvState()
        {
            InitializeAttributes();
            // Set after the paths and registry flag are loaded, and not read from any stored
            // setting.
            defaultOnlineLocation = DataLocations.NewZealand;
        }

        ~CvState()
        {
            Dispose(false);
        }
        #endregion
        #region Dispose

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Managed objects are disposed only on the Dispose(true) path; the finalizer path only
        /// clears references. The disposed flag turns a second call into a no-op. Afterwards the
        /// static path and user properties return null until ResetState runs.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    if (hdlHomeUser != null)
                        hdlHomeUser.Dispose();
                    if (hdlLibraryUser != null)
                	    hdlLibraryUser.Dispose();
                }
                strDbFilePath = null;
                strBiDirPath = null;
                strCacheDirPath = null;
                strExeDirPath = null;
                hdlHomeUser = null;
                hdlLibraryUser = null;
                disposed = true;
            }
        }
        #endregion
        #region Methods
        private void InitializeAttributes()
        {
            using (var hdlCvNetEx = new CvNetEx())
            {
                strDbFilePath = hdlCvNetEx.GetLibraryServerDatabasePath();
                strBiDirPath = hdlCvNetEx.GetLibraryServerDataPath();
                strCacheDirPath = hdlCvNetEx.GetLibraryServerLocalCachePath();
                // An empty cache path falls back to the data path, so cache files go to the data
                // directory when no separate cache path is returned.
                if (string.IsNullOrEmpty(strCacheDirPath))
                {
                    strCacheDirPath = strBiDirPath;
                }
                strExeDirPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                hdlHomeUser = new CvHomeUser();
                hdlLibraryUser = new CvLicense();
            }
            // Load Registry
            using (var key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home", false))
            {
                if (key != null)
                {
                    int intResult = 0;
                    // Get the flag of keeping any converted MP4 file
                    var objResult = key.GetValue("KeepConvertedFiles");
                    if (objResult != null && int.TryParse(objResult.ToString(), out intResult))
                        keepConvertedFile = intResult > 0;
                }
            }
        }

        /// <summary>
        /// CreateSubKey opens the key for writing and creates it if absent. A present value is
        /// parsed, and a non-numeric one gives 0. A missing value gives 0 and, when
        /// createValueIfNotExists is true, is written as 0. Any exception is logged and gives -1.
        /// </summary>
        private int GetHomeKeyIntValue(string valueName, bool createValueIfNotExists)
        {
            int intResult = 0;
            try
            {
                using (var key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home"))
                {
                    if (key != null)
                    {
                        var objResult = key.GetValue(valueName);
                        if (objResult != null)
                            int.TryParse(objResult.ToString(), out intResult);
                        else if (createValueIfNotExists)
                            key.SetValue(valueName, 0);
                    }
                }
                return intResult;
            }
            catch (Exception ex)
            {
                CvLog.RecordMessage(ex, null, "{BCA6846A-D0FC-4e26-8555-64F905612574}");
                return -1;
            }
        }

        /// <summary>
        /// Disposes the current instance and constructs a new one, so paths, user objects, the
        /// registry flag and the cached library server answer are all read again.
        /// </summary>
        public static void ResetState()
        {
            if (hdlCntState != null)
                hdlCntState.Dispose();
            hdlCntState = new CvState();
        }
        #endregion
    }
}
