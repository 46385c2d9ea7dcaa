/*
 * Reads the per-user home record cache, where each record lives in its own Record_*.xml file under
 * Cache\<UserName>\CvHomeData\ in the configured binary directory. GetRecordList lists those files
 * and hands each one to GetRecordInfo. GetRecordInfo loads the file through
 * CvFileController.TryLoadingXmlDocument and reads the first CvLibraryRecord element under the
 * CvHomeData root. GetRecordList keeps the results that pass its ID and MetaValue filters, and
 * nothing is written.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.IO;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.Credential;

namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.CacheData
{
    internal class HomeRecordCacheReader : CvServiceProvider
    {
        #region Const Defination

        private const string ROOT_ELEMENT = "CvHomeData";

        private const string RECORD_INFO_ELEMENT = "CvLibraryRecord";

        private const string RECORD_ID_ELEMENT = "ID";

        private const string RECORD_META_VALUE_ELEMENT = "MetaValue";

        private const string RECORD_SYNC_TIME_ELEMENT = "SyncTime";

        private const string CACHE_ROOT = @"Cache\";
        private const string RECORD_CACHE_DIR_NAME = @"CvHomeData";
        #endregion

        public List<CvLibraryRecord> GetRecordList(AccountInfo info)
        {
            // <Cache Root>\<Username>\CvHomeData\
            string recordInfoDir = this.GetRecordInfoDirPath(info);
            // A missing directory gives null; an existing directory with no usable files gives an
            // empty list.
            if (!Directory.Exists(recordInfoDir))
            {
                return null;
            }

            DirectoryInfo targetDir = new DirectoryInfo(recordInfoDir);
            List<int> idList = new List<int>();
            List<CvLibraryRecord> recordInfoList = new List<CvLibraryRecord>();
            // Only files named Record_*.xml are read. When two files carry the same ID, the one
            // GetFiles lists first is kept.
            foreach (FileInfo file in targetDir.GetFiles("Record_*.xml"))
            {
                CvLibraryRecord recordInfo = this.GetRecordInfo(file.FullName);
                // GetRecordInfo accepts any integer ID, so zero and negative IDs are dropped here;
                // for example, a file holding ID 0 is skipped.
                if (recordInfo != null && !idList.Contains(recordInfo.ID) && recordInfo.ID > 0 && !string.IsNullOrEmpty(recordInfo.MetaValue))
                {
                    recordInfoList.Add(recordInfo);
                    idList.Add(recordInfo.ID);
                }
            }

            return recordInfoList;
        }

        private CvLibraryRecord GetRecordInfo(string xmlFilePath)
        {
            string prefix = null;
            XmlDocument xmlDoc = null;
            XmlNamespaceManager nsMgr = null;

            CvFileController.TryLoadingXmlDocument(xmlFilePath, out xmlDoc, out nsMgr, out prefix);
            if (xmlDoc == null)
            {
                return null;
            }

            // Only the first CvLibraryRecord under the root is read; any later ones in the same
            // file are ignored.
            XmlElement recordInfoElement = (XmlElement)xmlDoc.SelectSingleNode(
                                            string.Format(@"/{0}:{1}/{0}:{2}", prefix, ROOT_ELEMENT, RECORD_INFO_ELEMENT),
                                            nsMgr);

            int recordID = 0;
            string recordName = null;
            long syncTime = 0;

            if (recordInfoElement != null)
            {
                XmlElement temp = (XmlElement)recordInfoElement.SelectSingleNode(
                                    string.Format(@"{0}:{1}", prefix, RECORD_ID_ELEMENT),
                                    nsMgr);
                // A missing, empty or non-integer ID rejects the whole file with null.
                if (temp != null &&
                    !string.IsNullOrEmpty(temp.InnerText) &&
                    int.TryParse(temp.InnerText, out recordID))
                {
                }
                else
                {
                    return null;
                }

                temp = (XmlElement)recordInfoElement.SelectSingleNode(
                                    string.Format(@"{0}:{1}", prefix, RECORD_META_VALUE_ELEMENT),
                                    nsMgr);
                // MetaValue is required; empty text returns null.
                if (temp != null && !string.IsNullOrEmpty(temp.InnerText))
                {
                    recordName = temp.InnerText;
                }
                else
                {
                    return null;
                }

                temp = (XmlElement)recordInfoElement.SelectSingleNode(
                                    string.Format(@"{0}:{1}", prefix, RECORD_SYNC_TIME_ELEMENT),
                                    nsMgr);
                // SyncTime is optional and stays 0 when it is missing or not a valid long.
                if (temp != null && !string.IsNullOrEmpty(temp.InnerText))
                {
                    long.TryParse(temp.InnerText, out syncTime);
                }

                CvLibraryRecord item = new CvLibraryRecord()
                {
                    ID = recordID,
                    MetaValue = recordName,
                    SyncTime = syncTime
                };

                return item;
            }

            // A file whose root is not named CvHomeData, or that has no CvLibraryRecord child,
            // also yields null.
            return null;
        }

        private string GetRecordInfoDirPath(AccountInfo info)
        {
            ILibraryInfo libraryConfigInfo = base.GetServiceInType<ILibraryInfo>();

            string recordDir = string.Format(@"{0}{1}{2}\{3}\",
                                    libraryConfigInfo.BinaryDirPath,
                                    CACHE_ROOT,
                                    info.UserName,
                                    RECORD_CACHE_DIR_NAME);
            return recordDir;
        }
    }
}
