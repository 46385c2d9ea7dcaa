/*
 * Reads and writes the account name and password kept in the XML configuration files of the Home
 * and Upload services. Both GetCredential methods load a file at BinaryDirPath plus a fixed
 * relative path and find the first service element under the CvConfiguration root. They return an
 * AccountInfo only when its user name and password are both non-empty, decrypting the password
 * with the CvCrypto service. UploadCredentialManager.SetCredential writes the other way: it
 * encrypts the password, creates the file if needed and drops older elements with the same user
 * name. Both classes take ILibraryInfo and CvCrypto from their service container.
 */
using System;
using System.Linq;
using System.Xml;
using System.IO;
using ElvaRia.Upload.Components;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.Credential
{
    /// <summary>
    /// Carries a credential between readers and writers; Password holds the plain value, since the
    /// readers decrypt before filling it and SetCredential encrypts when writing.
    /// </summary>
    class AccountInfo
    {
        #region Public Member Properties

        public string UserName { get; set; }

        public string Password { get; set; }
        #endregion
    }

    class HomeCredentialReader : CvServiceProvider
    {
        #region File Format Const Strings

        private const string CONFIGURE_NAMESPACE = "http://tempuri.org/CvHomeData.xsd";
        private const string ROOT_ELEMENT = "CvConfiguration";
        private const string CONFIG_ELEMENT = "ElvaRiaHome";
        private const string USER_NAME_ELEMENT = "UserName";
        private const string PASSWORD_ELEMENT = "Password";

        /// <summary>
        /// Relative to BinaryDirPath, which is joined without a separator and so must end with one.
        /// </summary>
        private const string CONFIGURE_FILE_PATH = "Cache\\Configuration\\CvHomeConfigure.xml";

        #endregion

        #region Public Methods

        /// <summary>
        /// Returns null when the file is missing or fails to load, when it lacks an ElvaRiaHome
        /// element, or when UserName or Password is empty; only the first matching ElvaRiaHome
        /// element is read.
        /// </summary>
        public AccountInfo GetCredential()
        {
            // Check whether the file exists
            string filePath = this.GetCredentialFilePath();
            if (!File.Exists(filePath))
            {
                return null;
            }

            XmlDocument xml = null;
            XmlNamespaceManager nsMgr = null;
            string nsPrefix = null;
            CvFileController.TryLoadingXmlDocument(filePath, out xml, out nsMgr, out nsPrefix);
            if (xml == null)
            {
                return null;
            }

            CvCrypto crypto = this.GetServiceInType<CvCrypto>();

            // The "cv" prefix is resolved through the namespace manager that TryLoadingXmlDocument
            // returns. The path matches only a ElvaRiaHome element directly under the
            // CvConfiguration root.
            string selector = String.Format("/cv:{0}/cv:{1}", ROOT_ELEMENT, CONFIG_ELEMENT);
            XmlElement configElement = (XmlElement)xml.SelectSingleNode(selector, nsMgr);
            if (configElement != null)
            {
                // User Name
                XmlElement userNameElem = (XmlElement)configElement.SelectSingleNode(String.Format("cv:{0}", USER_NAME_ELEMENT), nsMgr);
                // A user name without a password is treated as no credential at all.
                if (userNameElem != null && !String.IsNullOrEmpty(userNameElem.InnerText))
                {
                    // Password
                    XmlElement passwordElem = (XmlElement)configElement.SelectSingleNode(String.Format("cv:{0}", PASSWORD_ELEMENT), nsMgr);
                    if (passwordElem != null && !String.IsNullOrEmpty(passwordElem.InnerText))
                    {
                        // The stored password is decrypted here, so AccountInfo.Password carries
                        // the plain value.
                        return new AccountInfo() { UserName = userNameElem.InnerText, Password = crypto.Decrypt64BaseString(passwordElem.InnerText) };
                    }
                }
            }

            return null;
        }

        private string GetCredentialFilePath()
        {
            ILibraryInfo binaryInfo = this.GetServiceInType<ILibraryInfo>();
            // For example, a BinaryDirPath of D:\Svc\ gives
            // D:\Svc\Cache\Configuration\CvHomeConfigure.xml.
            return String.Format("{0}{1}", binaryInfo.BinaryDirPath, CONFIGURE_FILE_PATH);
        }
        #endregion

    }

    /// <summary>
    /// Applies the same read rules as HomeCredentialReader to the Upload file and its ElvaRiaUpload
    /// element, and adds SetCredential for writing.
    /// </summary>
    class UploadCredentialManager : CvServiceProvider
    {
        #region File Format Const Strings

        private const string CONFIGURE_NAMESPACE = "http://tempuri.org/CvUploadData.xsd";
        private const string ROOT_ELEMENT = "CvConfiguration";
        private const string CONFIG_ELEMENT = "ElvaRiaUpload";
        private const string USER_NAME_ELEMENT = "UserName";
        private const string PASSWORD_ELEMENT = "Password";

        private const string CONFIGURE_FILE_PATH = "Cache\\Configuration\\CvUploadConfigure.xml";

        #endregion

        #region Public Methods

        /// <summary>
        /// Because SetCredential inserts each new entry ahead of the older ones, the first element
        /// read here is the most recently written one.
        /// </summary>
        public AccountInfo GetCredential()
        {
            // Check whether the file exists
            string filePath = this.GetCredentialFilePath();
            if (!File.Exists(filePath))
            {
                return null;
            }

            XmlDocument xml = null;
            XmlNamespaceManager nsMgr = null;
            string nsPrefix = null;
            CvFileController.TryLoadingXmlDocument(filePath, out xml, out nsMgr, out nsPrefix);
            if (xml == null)
            {
                return null;
            }

            CvCrypto crypto = this.GetServiceInType<CvCrypto>();

            string selector = String.Format("/cv:{0}/cv:{1}", ROOT_ELEMENT, CONFIG_ELEMENT);
            XmlElement configElement = (XmlElement)xml.SelectSingleNode(selector, nsMgr);
            if (configElement != null)
            {
                // User Name
                XmlElement userNameElem = (XmlElement)configElement.SelectSingleNode(String.Format("cv:{0}", USER_NAME_ELEMENT), nsMgr);
                if (userNameElem != null && !String.IsNullOrEmpty(userNameElem.InnerText))
                {
                    // Password
                    XmlElement passwordElem = (XmlElement)configElement.SelectSingleNode(String.Format("cv:{0}", PASSWORD_ELEMENT), nsMgr);
                    if (passwordElem != null && !String.IsNullOrEmpty(passwordElem.InnerText))
                    {
                        return new AccountInfo() { UserName = userNameElem.InnerText, Password = crypto.Decrypt64BaseString(passwordElem.InnerText) };
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Writes info as the first ElvaRiaUpload element and removes older elements with the same
        /// user name. Example: with elements for alice and bob, SetCredential(bob) leaves the new
        /// bob followed by alice. Save rewrites the whole file.
        /// </summary>
        public void SetCredential(AccountInfo info)
        {
            // get file path
            string filePath = this.GetCredentialFilePath();

            // create a new file on necessary
            XmlDocument xml = null;
            XmlNamespaceManager nsMgr = null;
            string nsPrefix = null;
            // Creates the file with an empty CvConfiguration root in the Upload namespace only
            // when it does not exist yet, so the load below has a document to work on.
            CvFileController.CreateXmlDocumentIfNotExists(ROOT_ELEMENT, CONFIGURE_NAMESPACE, filePath);
            CvFileController.TryLoadingXmlDocument(filePath, out xml, out nsMgr, out nsPrefix);

            // create config element
            XmlElement newElem = this.CreateCredentialElement(xml, nsMgr, info);

            // update the file element
            string selector = String.Format("/cv:{0}/cv:{1}", ROOT_ELEMENT, CONFIG_ELEMENT);
            // Count forces the list to be evaluated before the new element is inserted, so the
            // list holds only the older elements and the removal loop cannot remove the new one.
            XmlNodeList nodeList = xml.SelectNodes(selector, nsMgr);
            if (nodeList != null && nodeList.Count > 0)
            {
                // Inserting ahead of the first existing element makes the new one the element that
                // GetCredential's SelectSingleNode finds.
                xml.DocumentElement.InsertBefore(newElem, (XmlElement)nodeList[0]);

                foreach (XmlElement elem in nodeList)
                {
                    XmlElement userName = (XmlElement)elem.SelectSingleNode(String.Format("cv:{0}", USER_NAME_ELEMENT), nsMgr);
                    // The match uses exact, case-sensitive string equality on UserName.
                    if (userName != null && userName.InnerText == info.UserName)
                    {
                        // remove elements for the same user first
                        // this is used to prevent from duplicating credential info
                        xml.DocumentElement.RemoveChild(elem);
                    }
                }
            }
            else
            {
                xml.DocumentElement.AppendChild(newElem);
            }

            // save
            xml.Save(filePath);
        }

        private string GetCredentialFilePath()
        {
            ILibraryInfo binaryInfo = this.GetServiceInType<ILibraryInfo>();
            return String.Format("{0}{1}", binaryInfo.BinaryDirPath, CONFIGURE_FILE_PATH);
        }

        private XmlElement CreateCredentialElement(XmlDocument xmlDoc, XmlNamespaceManager nsMgr, AccountInfo credential)
        {
            CvCrypto crypto = this.GetServiceInType<CvCrypto>();

            // Children are created in the root's namespace so that the cv-prefixed selectors used
            // when reading can match them.
            XmlElement configElem = xmlDoc.CreateElement(CONFIG_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);

            // User Name
            XmlElement userNameElem = xmlDoc.CreateElement(USER_NAME_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);
            userNameElem.InnerText = credential.UserName;
            configElem.AppendChild(userNameElem);

            // Password
            XmlElement passwordElem = xmlDoc.CreateElement(PASSWORD_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);
            // Stored encrypted; GetCredential reverses this with Decrypt64BaseString.
            passwordElem.InnerText = crypto.EncryptTo64BaseString(credential.Password);
            configElem.AppendChild(passwordElem);

            return configElem;
        }

        #endregion
    }
}
