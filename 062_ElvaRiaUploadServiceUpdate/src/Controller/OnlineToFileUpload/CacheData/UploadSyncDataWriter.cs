/*
 * Records uploaded data checksums in a shared store that does not depend on the account, under
 * Cache\Common\Data Uploaded\ in the configured binary directory, spread over files named by
 * checksum prefix. SetSyncDataList passes each item to SetSyncData, which picks the file and has
 * CvFileController create it with a bare CvLibraryData root if needed. SetSyncData then loads the
 * file and adds a DataUploaded element, built by CreateDataInfoElement, only when no entry with
 * the same Checksum is there yet.
 */
using System;
using System.Collections.Generic;
using ElvaRia.Upload.Components;
using System.Xml;

namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.CacheData
{
    internal class UploadSyncDataWriter : CvServiceProvider
    {
        #region Const Defination

        private const string XML_NAMESPACE = "http://tempuri.org/CvLibraryData.xsd";

        private const string ROOT_ELEMENT = "CvLibraryData";

        private const string DATA_INFO_ELEMENT = "DataUploaded";
        private const string DATA_CHECKSUM_ELEMENT = "Checksum";
        private const string DATA_SYNC_TIME_ELEMENT = "UploadDate";

        private const string SYNC_DATA_DIR_PATH = @"Cache\Common\Data Uploaded\";
        private const string SYNC_FILE_PREFIX = "Data_";

        #endregion
                
        public void SetSyncDataList(List<CvLibraryData> syncDataList)
        {
            // The directory is not created here; CreateXmlDocumentIfNotExists creates it when it
            // handles each file.
            string syncDataDir = this.GetSyncDataDirPath();

            foreach (CvLibraryData item in syncDataList)
            {
                this.SetSyncData(syncDataDir, item);
            }
        }

        private void SetSyncData(string syncDataDirPath, CvLibraryData data)
        {
            // Needs a Checksum of at least two characters. Its first two, upper-cased, pick the
            // file; for example, "3fa9c0" goes to Data_3F.xml. Only the file name is upper-cased,
            // and the stored Checksum keeps its case.
            string xmlFilePath = string.Format(@"{0}{1}{2}.xml", 
                                            syncDataDirPath, 
                                            SYNC_FILE_PREFIX,
                                            data.Checksum.Substring(0, 2).ToUpper());

            CvFileController.CreateXmlDocumentIfNotExists(ROOT_ELEMENT, XML_NAMESPACE, xmlFilePath);

            string prefix = null;
            XmlDocument xmlDoc = null;
            XmlNamespaceManager nsMgr = null;

            CvFileController.TryLoadingXmlDocument(xmlFilePath, out xmlDoc, out nsMgr, out prefix);

            // XPath string equality is case-sensitive, so "3fa9" and "3FA9" share a file but count
            // as different entries.
            string xpath = string.Format(@"/{0}:{1}/{0}:{2}[{0}:{3}='{4}']", 
                                            prefix, 
                                            ROOT_ELEMENT, 
                                            DATA_INFO_ELEMENT,
                                            DATA_CHECKSUM_ELEMENT,
                                            data.Checksum);
            XmlElement oldDataInfoNode = (XmlElement)xmlDoc.SelectSingleNode(xpath, nsMgr);
            // When a match exists, nothing is changed or saved, so an earlier UploadDate is never
            // updated.
            if (oldDataInfoNode == null)
            {
                XmlElement newDataInfoNode = this.CreateDataInfoElement(xmlDoc, nsMgr, data);
                if (newDataInfoNode == null)
                {
                    return;
                }

                // Insert the new item into document with sorting it by checksum
                xpath = string.Format(@"/{0}:{1}/{0}:{2}[{0}:{3}>'{4}']", 
                                        prefix, 
                                        ROOT_ELEMENT, 
                                        DATA_INFO_ELEMENT,
                                        DATA_CHECKSUM_ELEMENT,
                                        data.Checksum);
                // The new element goes before the first DataUploaded whose Checksum passes the
                // XPath '>' test against the new checksum, or at the end when none does.
                XmlElement tmpNode = (XmlElement)xmlDoc.SelectSingleNode(xpath, nsMgr);
                if (tmpNode == null)
                {
                    xmlDoc.DocumentElement.AppendChild(newDataInfoNode);
                }
                else
                {
                    xmlDoc.DocumentElement.InsertBefore(newDataInfoNode, tmpNode);
                }

                xmlDoc.Save(xmlFilePath);
            }
        }

        private XmlElement CreateDataInfoElement(XmlDocument xmlDoc, XmlNamespaceManager nsMgr, CvLibraryData data)
        {
            // A null item or an empty Checksum yields no element, and SetSyncData then returns
            // without saving.
            if (data == null || string.IsNullOrEmpty(data.Checksum))
            {
                return null;
            }
            XmlElement newElement = xmlDoc.CreateElement(DATA_INFO_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);
            XmlElement newCheckSumElement = xmlDoc.CreateElement(DATA_CHECKSUM_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);
            newCheckSumElement.InnerText = data.Checksum;
            newElement.AppendChild(newCheckSumElement);

            // An UploadDate element is written only for a positive SyncDate.
            if (data.SyncDate > 0)
            {
                XmlElement newSyncDateElement = xmlDoc.CreateElement(DATA_SYNC_TIME_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);
                newSyncDateElement.InnerText = data.SyncDate.ToString();
                newElement.AppendChild(newSyncDateElement);
            }

            return newElement;
        }

        private string GetSyncDataDirPath()
        {
            ILibraryInfo libraryConfigInfo = base.GetServiceInType<ILibraryInfo>();
            // Example: "C:\App\" gives "C:\App\Cache\Common\Data Uploaded\".
            string syncDataDir = string.Format("{0}{1}",
                            libraryConfigInfo.BinaryDirPath,
                            SYNC_DATA_DIR_PATH);

            return syncDataDir;
        }
    }
}
