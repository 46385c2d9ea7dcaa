/*
 * Reads and writes the per-user uploaded-category cache at
 * Cache\<UserName>\CvLibraryCategoryData.xml under the configured binary directory; its
 * CvLibraryData root sits in the XML_NAMESPACE namespace. GetCategoryInfo parses the
 * CvLibraryCategory elements and keeps the first valid entry for each positive ID. SetCategoryInfo
 * first has CvFileController create the file with a bare root when it is missing or empty. It then
 * loads the file, appends one element per valid item built by CreateCategoryInfoElement, and
 * saves. Both methods get the path from GetCategoryInfoFilePath, and the element names written
 * here are the ones the reader searches for.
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
    internal class UploadCategoryCacheManager : CvServiceProvider
    {
        #region Const Defination

        /// <summary>
        /// Used as the root's namespace when the file is created. New children copy whatever
        /// namespace URI the loaded root has, so the reader and writer keep working with an
        /// existing file's namespace.
        /// </summary>
        private const string XML_NAMESPACE = "http://tempuri.org/CvLibraryData.xsd";

        private const string ROOT_ELEMENT = "CvLibraryData";

        private const string CATEGORY_INFO_ELEMENT = "CvLibraryCategory";

        private const string CATEGORY_ID_ELEMENT = "ID";

        private const string CATEGORY_META_VALUE_ELEMENT = "MetaValue";

        /// <summary>
        /// In the file the time is stored under this element name, while the object property is
        /// SyncTime.
        /// </summary>
        private const string CATEGORY_SYNC_TIME_ELEMENT = "UpdateTime";

        private const string CACHE_ROOT = @"Cache\";
        private const string SYNC_CATEGORY_XML = @"CvLibraryCategoryData.xml";

        #endregion

        public List<CvLibraryCategory> GetCategoryInfo(AccountInfo info)
        {
            // Null means the file is missing or unreadable; an empty list means no entry
            // qualified.
            string syncCaregoryXmlPath = this.GetCategoryInfoFilePath(info);
            if (!File.Exists(syncCaregoryXmlPath))
            {
                return null;
            }

            string prefix = null;
            XmlDocument xmlDoc = null;
            XmlNamespaceManager nsMgr = null;

            CvFileController.TryLoadingXmlDocument(syncCaregoryXmlPath, out xmlDoc, out nsMgr, out prefix);
            if (xmlDoc == null)
            {
                return null;
            }

            List<CvLibraryCategory> categoryList = new List<CvLibraryCategory>();
            List<int> idList = new List<int>();

            string xpath = string.Format(@"/{0}:{1}/{0}:{2}", prefix, ROOT_ELEMENT, CATEGORY_INFO_ELEMENT);
            foreach (XmlElement node in xmlDoc.SelectNodes(xpath, nsMgr))
            {
                int categoryID = 0;
                XmlElement tmpElement = (XmlElement)node.SelectSingleNode(
                                string.Format(@"{0}:{1}", prefix, CATEGORY_ID_ELEMENT),
                                nsMgr);
                // Only positive IDs that are not yet taken are accepted; for example, "0", "-1" or
                // a second "12" is skipped.
                if (tmpElement != null && 
                    !string.IsNullOrEmpty(tmpElement.InnerText) &&
                    int.TryParse(tmpElement.InnerText, out categoryID) &&
                    categoryID > 0 &&
                    !idList.Contains(categoryID))
                {
                    string categoryName = null;
                    XmlElement categoryNameNode = (XmlElement)node.SelectSingleNode(
                                string.Format(@"{0}:{1}", prefix, CATEGORY_META_VALUE_ELEMENT),
                                nsMgr);
                    if (categoryNameNode != null && !string.IsNullOrEmpty(categoryNameNode.InnerText))
                    {
                        categoryName = categoryNameNode.InnerText;
                    }

                    // UpdateTime is optional. Missing or unparsable text leaves SyncTime at 0, the
                    // same value the writer's omission of non-positive times reads back as.
                    long syncTime = 0;
                    XmlElement syncDateNode = (XmlElement)node.SelectSingleNode(
                                string.Format(@"{0}:{1}", prefix, CATEGORY_SYNC_TIME_ELEMENT),
                                nsMgr);
                    if (syncDateNode != null && !string.IsNullOrEmpty(syncDateNode.InnerText))
                    {
                        long.TryParse(syncDateNode.InnerText, out syncTime);
                    }

                    // Entries without MetaValue text are dropped and do not claim their ID.
                    if (!string.IsNullOrEmpty(categoryName))
                    {
                        CvLibraryCategory item = new CvLibraryCategory()
                        {
                            ID = categoryID,
                            MetaValue = categoryName,
                            SyncTime = syncTime
                        };
                        categoryList.Add(item);
                        idList.Add(categoryID);
                    }
                }
            }

            return categoryList;
        }

        public void SetCategoryInfo(AccountInfo info, List<CvLibraryCategory> categoryInfoList)
        {
            string syncCaregoryXmlPath = this.GetCategoryInfoFilePath(info);
            // Ensures the file has at least the root element before loading, so an absent or empty
            // file becomes a fresh document.
            CvFileController.CreateXmlDocumentIfNotExists(ROOT_ELEMENT, XML_NAMESPACE, syncCaregoryXmlPath);

            string prefix = null;
            XmlDocument xmlDoc = null;
            XmlNamespaceManager nsMgr = null;

            CvFileController.TryLoadingXmlDocument(syncCaregoryXmlPath, out xmlDoc, out nsMgr, out prefix);

            // New elements are appended after the existing children, in list order. No existing
            // entry is looked up or replaced here.
            foreach (CvLibraryCategory item in categoryInfoList)
            {
                XmlElement node = this.CreateCategoryInfoElement(
                                            xmlDoc,
                                            nsMgr,
                                            item);
                if (node != null)
                {
                    xmlDoc.DocumentElement.AppendChild(node);
                }
            }

            // The whole document is saved even when no item produced an element.
            xmlDoc.Save(syncCaregoryXmlPath);
        }

        public string GetCategoryInfoFilePath(AccountInfo info)
        {
            ILibraryInfo libraryConfigInfo = base.GetServiceInType<ILibraryInfo>();

            string recordDir = string.Format(@"{0}{1}{2}\",
                                    libraryConfigInfo.BinaryDirPath,
                                    CACHE_ROOT,
                                    info.UserName);

            string xmlFilePath = string.Format(@"{0}{1}",
                                    recordDir,
                                    SYNC_CATEGORY_XML);

            return xmlFilePath;
        }

        private XmlElement CreateCategoryInfoElement(XmlDocument xmlDoc, XmlNamespaceManager nsMgr, CvLibraryCategory categoryInfo)
        {
            // Negative IDs and an empty MetaValue produce no element; ID 0 passes this check.
            if (categoryInfo.ID < 0 || string.IsNullOrEmpty(categoryInfo.MetaValue))
            {
                return null;
            }

            // Each element is created in the root's namespace URI. It therefore serializes without
            // a prefix under the default xmlns, and the reader's cv-prefixed XPath finds it.
            XmlElement newElement = xmlDoc.CreateElement(CATEGORY_INFO_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);
            XmlElement newIDElement = xmlDoc.CreateElement(CATEGORY_ID_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);
            newIDElement.InnerText = categoryInfo.ID.ToString();
            newElement.AppendChild(newIDElement);

            XmlElement newCategoryNameElement = xmlDoc.CreateElement(CATEGORY_META_VALUE_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);
            newCategoryNameElement.InnerText = categoryInfo.MetaValue;
            newElement.AppendChild(newCategoryNameElement);

            // A SyncTime of 0 or less is left out. Reading it back gives 0 in either case, so, for
            // example, -5 round-trips as 0.
            if (categoryInfo.SyncTime > 0)
            {
                XmlElement newSyncTimeElement = xmlDoc.CreateElement(CATEGORY_SYNC_TIME_ELEMENT, xmlDoc.DocumentElement.NamespaceURI);
                newSyncTimeElement.InnerText = categoryInfo.SyncTime.ToString();
                newElement.AppendChild(newSyncTimeElement);
            }

            return newElement;
        }
    }
}
