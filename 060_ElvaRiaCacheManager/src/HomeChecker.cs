/*
 * Decides whether the Home feature is in use, by one of two checks. One check queries the video
 * library database for qualifying rows. The other looks in the local-machine registry for a stored
 * account name and password. Both checks write to one shared flag, so IsUsingHome reports
 * whichever check ran last, and reports false on a new instance. The registry check first moves
 * older values from the Library key into the Home key, so that values stored there are found in
 * the same call.
 */
using System.Data;
using System.IO;
using ElvaRiaPackageUtil;

using Microsoft.Win32;

namespace ElvaRia.Cache.Manager
{
    public class HomeChecker
    {
        private const string VIDEO_TABLE_NAME = "CV_Videos";

        /// <summary>
        /// Set only by the two determine methods. If the database check fails inside its try block,
        /// the flag keeps its previous value.
        /// </summary>
        private bool m_bIsUsingHome;
        /// <summary>
        /// If this is null or empty when the database check runs, it is replaced by the library
        /// server's database path. Later checks then reuse that stored path.
        /// </summary>
        private string m_strDatabase = string.Empty;

        /// <summary>
        /// A null or empty path is accepted here; the path is resolved later, in
        /// determineHomeUserFromDatabase.
        /// </summary>
        public HomeChecker(string strDatabase)
        {
            m_strDatabase = strDatabase;
        }

        public HomeChecker()
        {
        }

        /// <summary>
        /// A missing database file surfaces as a FileNotFoundException. Other failures are only
        /// printed, and the previous flag value is returned.
        /// </summary>
        public bool CheckFromDatabase()
        {
            determineHomeUserFromDatabase();

            return m_bIsUsingHome;
        }

        /// <summary>
        /// This check can write to HKLM: CreateSubKey creates missing keys, and the relocation step
        /// deletes and rewrites values. Both need write access to the registry.
        /// </summary>
        public bool CheckFromRegistry()
        {
            determineHomeUserFromRegistry();

            return m_bIsUsingHome;
        }

        private void determineHomeUserFromDatabase()
        {
            Database hdlDbConn = null;
            DataSet ds = null;

            if ((m_strDatabase == null) || (m_strDatabase.Equals(string.Empty))) {
                m_strDatabase = CvNet.GetLibraryServerDatabasePath();
            }

            // This throw sits outside the try block, so the exception reaches the caller of
            // CheckFromDatabase instead of being printed.
            if (!File.Exists(m_strDatabase)) {
                throw new FileNotFoundException("Cannot find database file. File: " + m_strDatabase);
            }

            try {
                hdlDbConn = new Database(m_strDatabase);
                ds = new DataSet();

                // Answer the question that whether there are any home videos in the library
                string strSQL = 
                    string.Format(
						"SELECT b.*  \r\n" +
						"FROM CV_Videos b \r\n" +
						"WHERE b.[ObjectTypeID] = {0}\r\n" +
						"AND b.[SourceURL] <> '{1}'\r\n" +
						"AND b.[HomeURL] LIKE '%home.videoportal.example%'; ",
                    1,
                    "http://home.videoportal.example/"); 

                // Only rows of ObjectTypeID 1 qualify. Their SourceURL must not equal the fixed
                // site root, and their HomeURL must contain that site's host.
                hdlDbConn.Fill(ref ds, VIDEO_TABLE_NAME, strSQL);

                if (ds != null) {
                    // The presence of any row is the answer. For example, 3 matching rows give
                    // true and 0 give false.
                    if (ds.Tables[VIDEO_TABLE_NAME].Rows.Count > 0) {
                        m_bIsUsingHome = true;
                    }
                    else {
                        m_bIsUsingHome = false;
                    }
                }
            }
            catch (System.Exception e) {
                // The flag is not reset here, so a fresh instance whose query fails returns false.
                System.Console.WriteLine(e.Message);
            }
        }

        /// <summary>
        /// Relocation runs first, so that a name and password still held under the old Library
        /// value names count in this check.
        /// </summary>
        private void determineHomeUserFromRegistry()
        {
            // Relocate the previous registry entries
            relocatePreviousRegistry();

            RegistryKey hdlMachineUsernameKey = null;
            RegistryKey hdlMachinePasswordKey = null;

            string masterHomeAccountName = string.Empty;
            string masterHomeAccountPassword = string.Empty;

            try {
                // CreateSubKey opens the key, or creates it if absent. GetValue returns the empty
                // default when the value is missing. A non-string value fails the cast, lands in
                // the catch, and is treated as empty.
                hdlMachineUsernameKey = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home");
                masterHomeAccountName = (string)hdlMachineUsernameKey.GetValue("HomeAccountName", string.Empty);
            }
            catch (System.Exception e) {
                System.Console.WriteLine(e.ToString());
                masterHomeAccountName = string.Empty;
            }
            finally {
                if (hdlMachineUsernameKey != null) {
                    hdlMachineUsernameKey.Close();
                }
            }

            try {
                hdlMachinePasswordKey = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home");
                masterHomeAccountPassword = (string)hdlMachinePasswordKey.GetValue("HomeAccountPassword", string.Empty);
            }
            catch (System.Exception e) {
                System.Console.WriteLine(e.ToString());
                masterHomeAccountPassword = string.Empty;
            }
            finally {
                if (hdlMachinePasswordKey != null) {
                    hdlMachinePasswordKey.Close();
                }
            }

            if (masterHomeAccountName == null) {
                masterHomeAccountName = string.Empty;
            }

            if (masterHomeAccountPassword == null) {
                masterHomeAccountPassword = string.Empty;
            }

            // Both values must be non-empty. For example, a name of "x" with an empty password
            // gives false.
            if ((masterHomeAccountName.Equals(string.Empty) == true) || 
                (masterHomeAccountPassword.Equals(string.Empty) == true)) {
                m_bIsUsingHome = false;
            }
            else {
                m_bIsUsingHome = true;
            }
        }

        /// <summary>
        /// Reads the HomeManagerName and HomeManagerPassword values from the Library key and
        /// deletes each one right after reading it. The pair is copied into the Home key as
        /// HomeAccountName and HomeAccountPassword only when both were non-empty. A name found
        /// without a password is therefore removed and not carried over.
        /// </summary>
        private void relocatePreviousRegistry()
        {

            #region 1. the first time to move the registry of the Home manmager name
   
            RegistryKey hdlDeletedMachineUsernameKey = null;
            string strMasterHomeAccountName = string.Empty;
            try
            {
                hdlDeletedMachineUsernameKey = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Library");
                strMasterHomeAccountName = (string)hdlDeletedMachineUsernameKey.GetValue("HomeManagerName", string.Empty);

                // Passing false means no exception is raised when the value is already gone, as it
                // is on every run after the first move.
                hdlDeletedMachineUsernameKey.DeleteValue("HomeManagerName", false);
            }
            catch (System.Exception e)
            {
                System.Console.WriteLine(e.ToString());
                strMasterHomeAccountName = string.Empty;
            }
            finally
            {
                if (hdlDeletedMachineUsernameKey != null)
                {
                    hdlDeletedMachineUsernameKey.Close();
                }
            }

            #endregion

            #region 2. the sencond time to move the registry of the Home manmager password

            RegistryKey hdlDeletedMachinePasswordKey = null;
            string strMasterHomeAccountPassword = string.Empty;
            try
            {
                hdlDeletedMachinePasswordKey = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Library");
                strMasterHomeAccountPassword = (string)hdlDeletedMachinePasswordKey.GetValue("HomeManagerPassword", string.Empty);

                hdlDeletedMachinePasswordKey.DeleteValue("HomeManagerPassword", false);
            }
            catch (System.Exception e)
            {
                System.Console.WriteLine(e.ToString());
                strMasterHomeAccountPassword = string.Empty;
            }
            finally
            {
                if (hdlDeletedMachinePasswordKey != null)
                {
                    hdlDeletedMachinePasswordKey.Close();
                }
            }
            #endregion

            if (strMasterHomeAccountName == null)
            {
                strMasterHomeAccountName = string.Empty;
            }

            if (strMasterHomeAccountPassword == null)
            {
                strMasterHomeAccountPassword = string.Empty;
            }

            if ((strMasterHomeAccountName.Equals(string.Empty) == true) ||
                (strMasterHomeAccountPassword.Equals(string.Empty) == true))
            {
                // If either value is empty, the Home key is left untouched, so accounts already
                // stored there survive.
                return;
            }
            #region 3. save the new the Home manmager name into the registry

            RegistryKey hdlMachineUsernameKey = null;
            try
            {
                hdlMachineUsernameKey = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home");
                // SetValue overwrites any HomeAccountName already in the Home key.
                hdlMachineUsernameKey.SetValue("HomeAccountName", strMasterHomeAccountName);
            }
            catch (System.Exception e)
            {
                System.Console.WriteLine(e.ToString());
                strMasterHomeAccountName = string.Empty;
            }
            finally
            {
                if (hdlMachineUsernameKey != null)
                {
                    hdlMachineUsernameKey.Close();
                }
            }
            #endregion

            #region 4. save the new the Home manmager password into the registry

            RegistryKey hdlMachinePasswordKey = null;
            try
            {
                hdlMachinePasswordKey = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home");
                hdlMachinePasswordKey.SetValue("HomeAccountPassword", strMasterHomeAccountPassword);
            }
            catch (System.Exception e)
            {
                System.Console.WriteLine(e.ToString());
                strMasterHomeAccountPassword = string.Empty;
            }
            finally
            {
                if (hdlMachinePasswordKey != null)
                {
                    hdlMachinePasswordKey.Close();
                }
            }

            #endregion
        }

        /// <summary>
        /// Returns the stored result without running any check again.
        /// </summary>
        public bool IsUsingHome
        {
            get { return m_bIsUsingHome; }
        }

        /// <summary>
        /// Set this before calling CheckFromDatabase. An empty value makes that check look up the
        /// library server's path.
        /// </summary>
        public string DataBase
        {
            set { m_strDatabase = value; }
            get { return m_strDatabase; }
        }
    }
}
