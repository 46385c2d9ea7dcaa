/*
 * Reads the per-user category list from Cache\<UserName>\CvHomeCategoryData.xml under the
 * configured binary directory. GetCategoryInfo gets that path from GetCategoryInfoFilePath, which
 * looks up ILibraryInfo through the inherited service lookup. It then loads the file with
 * CvFileController.TryLoadingXmlDocument and turns each valid CvLibraryCategory element under the
 * CvHomeData root into a CvLibraryCategory object. Nothing is written back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.IO;
using ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.Credential;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.CacheData
{
    internal class HomeCategoryCacheReader : CvServiceProvider
    {
        #region Const Defination

        private const string ROOT_ELEMENT = "CvHomeData";

        private const string CATEGORY_INFO_ELEMENT = "CvLibraryCategory";

        private const string CATEGORY_ID_ELEMENT = "ID";

        private const string CATEGORY_META_VALUE_ELEMENT = "MetaValue";

        private const string CATEGORY_SYNC_TIME_ELEMENT = "SyncTime";

        /// <summary>
        /// This is joined to BinaryDirPath with no separator between them, so BinaryDirPath has to
        /// end in a backslash.
        /// </summary>
        private const string HOME_CACHE_ROOT = @"Cache\";
        private const string SYNC_CATEGORY_XML = @"CvHomeCategoryData.xml";

        #endregion
                
        public List<CvLibraryCategory> GetCategoryInfo(AccountInfo info)
        {
            // Returns null when the file is absent or cannot be parsed, and an empty list when it
            // parses but no entry qualifies.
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
            // Holds the IDs already accepted, so the first valid entry for an ID wins. An entry
            // rejected for an empty MetaValue does not reserve its ID.
            List<int> idList = new List<int>();

            string xpath = string.Format(@"/{0}:{1}/{0}:{2}", prefix, ROOT_ELEMENT, CATEGORY_INFO_ELEMENT);
            foreach (XmlElement node in xmlDoc.SelectNodes(xpath, nsMgr))
            {
                int categoryID = 0;
                XmlElement tmpElement = (XmlElement)node.SelectSingleNode(
                                string.Format(@"{0}:{1}", prefix, CATEGORY_ID_ELEMENT),
                                nsMgr);
                // Only zero and positive integers pass. An ID of "-3", "abc" or a missing ID
                // element skips the whole entry.
                if (tmpElement != null && 
                    !string.IsNullOrEmpty(tmpElement.InnerText) &&
                    int.TryParse(tmpElement.InnerText, out categoryID) &&
                    categoryID >= 0 &&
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

                    // SyncTime is optional; missing or unparsable text leaves it at 0.
                    long syncTime = 0;
                    XmlElement syncDateNode = (XmlElement)node.SelectSingleNode(
                                string.Format(@"{0}:{1}", prefix, CATEGORY_SYNC_TIME_ELEMENT),
                                nsMgr);
                    if (syncDateNode != null && !string.IsNullOrEmpty(syncDateNode.InnerText))
                    {
                        long.TryParse(syncDateNode.InnerText, out syncTime);
                    }

                    // Example: entries (5,"A"), (5,"B") and (7,"") yield only ID 5 with MetaValue
                    // "A".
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

        private string GetCategoryInfoFilePath(AccountInfo info)
        {
            ILibraryInfo libraryConfigInfo = base.GetServiceInType<ILibraryInfo>();

            string recordDir = string.Format(@"{0}{1}{2}\",
                                    libraryConfigInfo.BinaryDirPath,
                                    HOME_CACHE_ROOT,
                                    info.UserName);

            string xmlFilePath = string.Format(@"{0}{1}",
                                    recordDir,
                                    SYNC_CATEGORY_XML);

            return xmlFilePath;
        }
    }
}
