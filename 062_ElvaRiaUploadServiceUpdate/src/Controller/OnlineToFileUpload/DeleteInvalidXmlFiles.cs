/*
 * Deletes cached XML files whose root element does not match the format expected for their
 * location. Update first reads the Upload credential, and only when one exists does it check the
 * account's category file, the account's two record folders and the shared file-sync folder. Each
 * candidate goes through DeleteIfDifferent, which loads the file and removes it when its root
 * namespace or root element name differs from the expected pair. Files that cannot be loaded are
 * left in place.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.XPath;
using ElvaRia.Upload.Components;
using ElvaRiaPackageUtil;
using ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.Credential;

namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload
{
    class DeleteInvalidXmlFiles : CvServiceProvider, IServiceUpdater
    {
        #region File Format Const String
        private const string HOME_NAMESPACE = "http://tempuri.org/CvHomeData.xsd";
        private const string HOME_ROOT_ELEMENT = "CvHomeData";
        private const string HOME_FILE_SYNC_DIR_PATH = "Cache\\Common\\File Sync\\";

        private const string HOME_RECORD_CACHE_DIR_NAME = "CvHomeData";
        private const string HOME_RECORD_PATTERN = "Record_*.xml";
        private const string HOME_FILE_PATTERN = "SyncFile_*.xml";

        private const string UPLOAD_NAMESPACE = "http://tempuri.org/CvLibraryData.xsd";
        private const string UPLOAD_ROOT_ELEMENT = "CvLibraryData";
        private const string UPLOAD_FILE_SYNC_DIR_PATH = "Cache\\Common\\Data Uploaded\\";

        private const string UPLOAD_RECORD_CACHE_DIR_NAME = "CvRecordData";
        private const string UPLOAD_RECORD_PATTERN = "Record_*.xml";
        private const string UPLOAD_FILE_PATTERN = "Data_*.xml";

        /// <summary>
        /// Cache paths below are built as BinaryDirPath + CACHE_ROOT + user name, so BinaryDirPath
        /// must end with a separator.
        /// </summary>
        private const string CACHE_ROOT = "Cache\\";
        private const string SYNC_CATEGORY_XML = "CvLibraryCategoryData.xml";
        #endregion

        #region IServiceUpdater 成员

        public void Update()
        {
            try
            {
                // credential
                AccountInfo info = null;
                using (UploadCredentialManager manager = new UploadCredentialManager())
                {
                    manager.Services = new System.ComponentModel.Design.ServiceContainer(this.Services);

                    info = manager.GetCredential();
                }
                // With no Upload credential no check runs at all, including the file-sync check
                // that does not need the account.
                if (info != null)
                {
                    this.DeleteCategoryXmlFile(info);
                    this.DeleteRecordXmlFiles(info);
                    this.DeleteDataXmlFiles();
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Keeps a file only when its root element is in targetNamespace and is named targetRoot.
        /// Example: a Record_1.xml under CvRecordData whose root is CvHomeData in the Home
        /// namespace fails the namespace test and is deleted.
        /// </summary>
        private void DeleteIfDifferent(string xmlFilePath, string targetNamespace, string targetRoot)
        {
            string nsPrefix = null;
            XmlDocument xmlDoc = null;
            XmlNamespaceManager nsMgr = null;
            CvFileController.TryLoadingXmlDocument(xmlFilePath, out xmlDoc, out nsMgr, out nsPrefix);

            // A file that fails to load gives no document and is kept, so this method does not
            // delete unreadable files.
            if (xmlDoc == null)
            {
                return;
            }

            bool  needToDelete = false;
            if (xmlDoc.DocumentElement == null || xmlDoc.DocumentElement.NamespaceURI != targetNamespace)
            {
                needToDelete = true;
            }
            else
            {
                // The prefix comes from the loader's namespace manager; the absolute path matches
                // only when the document element itself is named targetRoot.
                string selector = String.Format("/{0}:{1}", nsPrefix, targetRoot);
                XmlElement rootElement = (XmlElement)xmlDoc.SelectSingleNode(selector, nsMgr);
                if (rootElement == null)
                {
                    needToDelete = true;
                }
            }

            if (needToDelete)
            {
                CvFileController.DeleteFileIfExists(xmlFilePath);
            }
        }

        private void DeleteCategoryXmlFile(AccountInfo info)
        {
            ILibraryInfo binaryInfo = this.GetServiceInType<ILibraryInfo>();
            // For example, a BinaryDirPath of D:\Svc\ and the user bob give D:\Svc\Cache\bob\; the
            // user name is used verbatim as a folder name.
            string dirPath = String.Format("{0}{1}{2}\\", binaryInfo.BinaryDirPath, CACHE_ROOT, info.UserName);
            string categoryXmlPath = String.Format("{0}{1}", dirPath, SYNC_CATEGORY_XML);
            if (File.Exists(categoryXmlPath))
            {
                this.DeleteIfDifferent(categoryXmlPath, UPLOAD_NAMESPACE, UPLOAD_ROOT_ELEMENT);
            }
        }

        private void DeleteRecordXmlFiles(AccountInfo info)
        {
            ILibraryInfo binaryInfo = this.GetServiceInType<ILibraryInfo>();
            // Record files in the CvHomeData folder are checked against the Home format and those
            // in CvRecordData against the Upload format; GetFiles looks only at the top level of
            // each folder.
            string dirPath = String.Format("{0}{1}{2}\\{3}\\", binaryInfo.BinaryDirPath, CACHE_ROOT, info.UserName, HOME_RECORD_CACHE_DIR_NAME);

            if (Directory.Exists(dirPath))
            {
                DirectoryInfo dir = new DirectoryInfo(dirPath);
                FileInfo[] fileList = dir.GetFiles(HOME_RECORD_PATTERN);
                foreach (FileInfo file in fileList)
                {
                    this.DeleteIfDifferent(file.FullName, HOME_NAMESPACE, HOME_ROOT_ELEMENT);
                }
            }

            dirPath = String.Format("{0}{1}{2}\\{3}\\", binaryInfo.BinaryDirPath, CACHE_ROOT, info.UserName, UPLOAD_RECORD_CACHE_DIR_NAME);
            if (Directory.Exists(dirPath))
            {
                DirectoryInfo dir = new DirectoryInfo(dirPath);
                FileInfo[] fileList = dir.GetFiles(UPLOAD_RECORD_PATTERN);
                foreach (FileInfo file in fileList)
                {
                    this.DeleteIfDifferent(file.FullName, UPLOAD_NAMESPACE, UPLOAD_ROOT_ELEMENT);
                }
            }
        }

        private void DeleteDataXmlFiles()
        {
            ILibraryInfo binaryInfo = this.GetServiceInType<ILibraryInfo>();
            // This folder is shared rather than per user, and only the SyncFile_*.xml files in it
            // are checked, against the Home format.
            string dirPath = String.Format("{0}{1}", binaryInfo.BinaryDirPath, HOME_FILE_SYNC_DIR_PATH);

            if (Directory.Exists(dirPath))
            {
                DirectoryInfo dir = new DirectoryInfo(dirPath);
                FileInfo[] fileList = dir.GetFiles(HOME_FILE_PATTERN);
                foreach (FileInfo file in fileList)
                {
                    this.DeleteIfDifferent(file.FullName, HOME_NAMESPACE, HOME_ROOT_ELEMENT);
                }
            }
        }
        #endregion
    }
}
