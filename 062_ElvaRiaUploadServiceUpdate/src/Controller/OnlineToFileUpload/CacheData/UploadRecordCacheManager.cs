/*
 * Writes the per-user record cache as one XML file per record, Record_<ID>.xml, under
 * Cache\<UserName>\CvRecordData\ in the configured binary directory. SetRecordList makes the
 * directory, then calls SetRecordInfo for each record whose file is missing or empty.
 * SetRecordInfo has CvFileController create a bare CvLibraryData root in XML_NAMESPACE, reloads
 * the file, appends the element built by CreateRecordInfoElement and saves. Record files that
 * already have content are never rewritten.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElvaRia.Upload.Components;
using System.IO;
using System.Xml;
using ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.Credential;

namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.CacheData
{
    internal class UploadRecordCacheManager : CvServiceProvider
    {
        #region Const Defination

        private const string XML_NAMESPACE = "http://tempuri.org/CvLibraryData.xsd";

        private const string ROOT_ELEMENT = "CvLibraryData";

        private const string RECORD_INFO_ELEMENT = "CvLibraryRecord";

        private const string RECORD_ID_ELEMENT = "ID";

        private const string RECORD_META_VALUE_ELEMENT = "MetaValue";

        private const string RECORD_SYNC_TIME_ELEMENT = "UpdateTime";

        private const string CACHE_ROOT = @"Cache\";
        private const string RECORD_CACHE_DIR_NAME = @"CvRecordData";
        #endregion

        public string GetRecordInfoDirPath(AccountInfo info)
        {
            ILibraryInfo libraryConfigInfo = base.GetServiceInType<ILibraryInfo>();

            string recordDir = string.Format(@"{0}{1}{2}\{3}\",
                                    libraryConfigInfo.BinaryDirPath,
                                    CACHE_ROOT,
                                    info.UserName,
                                    RECORD_CACHE_DIR_NAME);
            return recordDir;
        }

        public void SetRecordList(AccountInfo info, List<CvLibraryRecord> recordInfoList)
        {
            // <Cache Root>\<Username>\CvRecordData\
            string recordInfoDir = this.GetRecordInfoDirPath(info);
            CvFileController.CreateDirectoryIfNotExists(recordInfoDir);

            // Holds the IDs written during this call, so a repeated ID later in the list is
            // skipped.
            List<int> idList = new List<int>();
            foreach (CvLibraryRecord recordInfo in recordInfoList)
            {
                if (!idList.Contains(recordInfo.ID))
                {
                    // <Record Cache Folder>\Record_831.xml
                    string recordFileName = string.Format(@"{0}Record_{1}.xml",
                                                        recordInfoDir,
                                                        recordInfo.ID);
                    FileInfo recordFile = new FileInfo(recordFileName);
                    // An existing file with any content is kept as it is, so later calls do not
                    // update a record's MetaValue or time; for example, Record_831.xml keeps its
                    // first written form.
                    if (!recordFile.Exists || recordFile.Length == 0)
                    {
                        this.SetRecordInfo(recordInfo, recordFileName);
                        idList.Add(recordInfo.ID);
                    }
                }
            }
        }

        private void SetRecordInfo(CvLibraryRecord recordInfo, string xmlFilePath)
        {
            // Creating the root first means a new file is loaded as a fresh CvLibraryData document
            // to append to.
            CvFileController.CreateXmlDocumentIfNotExists(ROOT_ELEMENT, XML_NAMESPACE, xmlFilePath);
            
            string prefix = null;
            XmlDocument xmlDoc = null;
            XmlNamespaceManager nsMgr = null;

            CvFileController.TryLoadingXmlDocument(xmlFilePath, out xmlDoc, out nsMgr, out prefix);

            XmlElement newRecordElement = this.CreateRecordInfoElement(xmlDoc, nsMgr, recordInfo);
            if (newRecordElement != null)
            {
                xmlDoc.DocumentElement.AppendChild(newRecordElement);
                xmlDoc.Save(xmlFilePath);
            }
        }

        private XmlElement CreateRecordInfoElement(XmlDocument xmlDoc, XmlNamespaceManager nsMgr, CvLibraryRecord recordInfo)
        {
            // Only positive IDs with MetaValue text produce an element. Otherwise null is returned
            // and SetRecordInfo saves nothing.
            if (recordInfo.ID <= 0 || string.IsNullOrEmpty(recordInfo.MetaValue))
            {
                return null;
            }

            // Created in the root's namespace, so the element serializes without a prefix under
            // the root's default xmlns.
            XmlElement newElement = xmlDoc.CreateElement(RECORD_INFO_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);
            XmlElement newIDElement = xmlDoc.CreateElement(RECORD_ID_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);
            newIDElement.InnerText = recordInfo.ID.ToString();
            newElement.AppendChild(newIDElement);

            XmlElement newRecordNameElement = xmlDoc.CreateElement(RECORD_META_VALUE_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);
            newRecordNameElement.InnerText = recordInfo.MetaValue;
            newElement.AppendChild(newRecordNameElement);

            // A SyncTime of 0 or less is left out rather than written.
            if (recordInfo.SyncTime > 0)
            {
                XmlElement newSyncTimeElement = xmlDoc.CreateElement(RECORD_SYNC_TIME_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);
                newSyncTimeElement.InnerText = recordInfo.SyncTime.ToString();
                newElement.AppendChild(newSyncTimeElement);
            }

            return newElement;
        }
    }
}
