/*
 * Collects the shared file-sync checksum list, which is not tied to any account, from every
 * SyncFile_*.xml under Cache\Common\File Sync\ in the configured binary directory. The public
 * GetSyncDataList walks those files and passes each one to the private overload. That overload
 * loads the file with CvFileController.TryLoadingXmlDocument and reads every FileSync element
 * under the CvHomeData root. The public method then returns the merged entries ordered by
 * Checksum.
 */
using System.Collections.Generic;
using System.Linq;
using ElvaRia.Upload.Components;
using System.IO;
using System.Xml;
using ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.Credential;

namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.CacheData
{
    internal class HomeSyncDataReader : CvServiceProvider
    {
        #region Const Defination

        private const string ROOT_ELEMENT = "CvHomeData";

        private const string DATA_INFO_ELEMENT = "FileSync";
        private const string DATA_CHECKSUM_ELEMENT = "Checksum";
        private const string DATA_SYNC_TIME_ELEMENT = "SyncDate";

        private const string SYNC_DATA_DIR_PATH = @"Cache\Common\File Sync\";
        private const string SYNC_FILE_XML_PREFIX = "SyncFile_";

        #endregion
                
        public List<CvLibraryData> GetSyncDataList()
        {
            string syncDataDir = this.GetSyncDataDirPath();

            // A missing directory, or one with no matching files, gives an empty list; this method
            // never returns null.
            List<CvLibraryData> allSyncDataList = new List<CvLibraryData>();

            if (Directory.Exists(syncDataDir))
            {
                DirectoryInfo targetDir = new DirectoryInfo(syncDataDir);

                foreach (FileInfo file in targetDir.GetFiles(string.Format("{0}*.xml", SYNC_FILE_XML_PREFIX)))
                {
                    List<CvLibraryData> syncInfo = this.GetSyncDataList(file.FullName);
                    // Unreadable files come back as null and are skipped. Entries are concatenated
                    // without removing checksums that repeat across files.
                    if (syncInfo != null && syncInfo.Count > 0)
                    {
                        allSyncDataList.AddRange(syncInfo);
                    }
                }
            }

            // LINQ orderby on strings uses the default, culture-sensitive string comparer, not an
            // ordinal one.
            var orderedlist = from data in allSyncDataList
                              orderby data.Checksum
                              select data;
            return orderedlist.ToList();

        }

        private List<CvLibraryData> GetSyncDataList(string xmlFilePath)
        {
            string prefix = null;
            XmlDocument xmlDoc = null;
            XmlNamespaceManager nsMgr = null;

            CvFileController.TryLoadingXmlDocument(xmlFilePath, out xmlDoc, out nsMgr, out prefix);
            if (xmlDoc == null)
            {
                return null;
            }

            string xpath = string.Format(@"/{0}:{1}/{0}:{2}", prefix, ROOT_ELEMENT, DATA_INFO_ELEMENT);
            List<CvLibraryData> syncDataList = new List<CvLibraryData>();
            // Every FileSync element in the file is read, not just the first.
            foreach (XmlElement node in xmlDoc.SelectNodes(xpath, nsMgr))
            {
                string checksum = null;
                long syncDate = 0;
                XmlElement temp = (XmlElement)node.SelectSingleNode(
                                    string.Format(@"{0}:{1}", prefix, DATA_CHECKSUM_ELEMENT),
                                    nsMgr);
                if (temp != null && !string.IsNullOrEmpty(temp.InnerText))
                {
                    checksum = temp.InnerText;
                }

                temp = (XmlElement)node.SelectSingleNode(
                                    string.Format(@"{0}:{1}", prefix, DATA_SYNC_TIME_ELEMENT),
                                    nsMgr);
                // SyncDate is optional and stays 0 if it is missing or unparsable.
                if (temp != null && !string.IsNullOrEmpty(temp.InnerText))
                {
                    long.TryParse(temp.InnerText, out syncDate);
                }

                // An entry without Checksum text is dropped; for example, a FileSync holding only
                // SyncDate yields nothing.
                if (!string.IsNullOrEmpty(checksum))
                {
                    CvLibraryData item = new CvLibraryData()
                    {
                        Checksum = checksum,
                        SyncDate = syncDate
                    };

                    syncDataList.Add(item);
                }
            }

            return syncDataList;
        }

        private string GetSyncDataDirPath()
        {
            ILibraryInfo libraryConfigInfo = base.GetServiceInType<ILibraryInfo>();
            // Example: "C:\App\" gives "C:\App\Cache\Common\File Sync\", since no separator is
            // added after BinaryDirPath.
            string syncDataDir = string.Format("{0}{1}",
                            libraryConfigInfo.BinaryDirPath,
                            SYNC_DATA_DIR_PATH);

            return syncDataDir;
        }
    }
}
