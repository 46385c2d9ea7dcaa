/*
 * Stores media-store asset records as XML files under a cache folder below BinaryDirPath, with one
 * file per asset id. Saving opens or creates the file for the id. It merges the new shared and
 * import children into an asset element whose five identifying attributes all match, or appends a
 * new asset element when none matches, and then writes the document back. Reading walks the same
 * asset, shared and import hierarchy lazily and rebuilds AssetInfo objects with their nested
 * lists. Listing ids scans the folder for .xml files, and service lookups go through a container
 * chained to the provider given at construction.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using ElvaRia.Upload.Components;

namespace ElvaRia.MediaStore.Components.Controllers
{
    internal class LocalLibraryMediaStoreAssetManager : IDisposable, IServiceProvider, IMediaStoreAssetManager
    {
        /// <summary>
        /// Relative to BinaryDirPath and written with backslash separators; this folder holds the
        /// per-asset XML files that are read and written here.
        /// </summary>
        const string ASSET_DIR_PATH = "Cache\\PushTo\\MediaStore\\Asset";
        /// <summary>
        /// Relative to BinaryDirPath; only HasAssetExisted looks in this folder, so existence is
        /// judged by a different folder from the one SaveAssetInfo writes to.
        /// </summary>
        const string WORKING_DIR_PATH = "Shared\\MediaStore";

        /// <summary>
        /// Set once the container has been disposed, so repeated Dispose calls and the finalizer
        /// release the container no more than once.
        /// </summary>
        bool disposed;
        /// <summary>
        /// Created in the constructor with the parent provider; ServiceContainer asks that parent
        /// for any service it does not hold itself.
        /// </summary>
        ServiceContainer services;

        /// <summary>
        /// Must be set before any path helper runs, because Path.Combine throws
        /// ArgumentNullException on a null path.
        /// </summary>
        public string BinaryDirPath { get; set; }

        #region IDispose
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    // Runs on both the explicit and the finalizer path; any exception is swallowed
                    // so disposal still marks the object as disposed.
                    services.Dispose();
                }
                catch
                {
                }
                disposed = true;
            }
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }
        #endregion

        #region IMediaStoreAssetManager
        void IMediaStoreAssetManager.SaveAssetInfo(AssetInfo assetInfo)
        {
            this.SaveMsAssetInfo(assetInfo);
        }

        AssetInfo IMediaStoreAssetManager.GetAssetInfo(string assetId)
        {
            // GetMsAssetInfo is lazy, so FirstOrDefault reads the file only up to the first asset
            // element; a missing file gives null.
            return this.GetMsAssetInfo(assetId).FirstOrDefault();
        }

        IEnumerable<AssetInfo> IMediaStoreAssetManager.GetAllAssetInfo(string assetId)
        {
            return this.GetMsAssetInfo(assetId);
        }

        IEnumerable<string> IMediaStoreAssetManager.GetAllAssetId()
        {
            return this.GetAllMsAssetId();
        }

        IEnumerable<AssetInfo> IMediaStoreAssetManager.GetAllAssets()
        {
            // The id sequence is an iterator and is never null, so a list is returned, and it is
            // empty when the folder has no XML files.
            List<AssetInfo> ret = null;
            var allAssetId = this.GetAllMsAssetId();
            if (allAssetId != null)
            {
                ret = new List<AssetInfo>();
                foreach (string assetId in allAssetId)
                {
                    // An unreadable or malformed file only drops that asset from the result.
                    // Because reading is deferred, the file parse actually happens inside this
                    // try, at FirstOrDefault.
                    try
                    {
                        AssetInfo assetInfo = this.GetMsAssetInfo(assetId).FirstOrDefault();
                        if (assetInfo != null)
                        {
                            ret.Add(assetInfo);
                        }
                    }
                    catch { }
                }
            }
            return ret;
        }

        bool IMediaStoreAssetManager.HasAssetExisted(string assetId)
        {
            bool ret = false;
            // The name here is the raw id plus ".xml", with no GUID normalisation, unlike the name
            // used by GetAssetXmlFilePath.
            string xmlFilePath = this.GetWorkingFolderXmlFilePath(assetId);
            FileInfo tempFileInfo = new FileInfo(xmlFilePath);
            ret = tempFileInfo.Exists;
            return ret;
        }
        #endregion

        public LocalLibraryMediaStoreAssetManager(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        ~LocalLibraryMediaStoreAssetManager()
        {
            Dispose(false);
        }

        string GetAssetDirPath()
        {
            // Creating the folder whenever it is missing means that even read-only calls such as
            // GetAllAssetId leave the directory in place.
            string ret = Path.Combine(this.BinaryDirPath, ASSET_DIR_PATH);
            if (Directory.Exists(ret) == false)
            {
                Directory.CreateDirectory(ret);
            }
            return ret;
        }

        string GetAssetXmlFilePath(string assetId)
        {
            string dirPath = this.GetAssetDirPath();
            Guid tempGuid = Guid.Empty;
            // GUID ids are reparsed so that different spellings of the same GUID lead to one file
            // name; any other id is used verbatim, e.g. "abc" becomes "abc.xml".
            if (Guid.TryParse(assetId, out tempGuid))
            {
                return Path.Combine(dirPath, tempGuid.ToUpper() + ".xml");
            }
            else
            {
                return Path.Combine(dirPath, assetId + ".xml");
            }
        }

        string GetWorkingFolderDirPath()
        {
            string ret = Path.Combine(this.BinaryDirPath, WORKING_DIR_PATH);
            if (Directory.Exists(ret) == false)
            {
                Directory.CreateDirectory(ret);
            }
            return ret;
        }

        string GetWorkingFolderXmlFilePath(string assetId)
        {
            string dirPath = this.GetWorkingFolderDirPath();
            return Path.Combine(dirPath, assetId + ".xml");
        }

        #region SaveAssetInfo
        void SaveMsAssetInfo(AssetInfo assetInfo)
        {
            // Every AssetInfo with the same Id shares one file, which can hold several asset
            // elements.
            string xmlFilePath = this.GetAssetXmlFilePath(assetInfo.Id);
            // The save is read-modify-write on the whole document, so concurrent saves to the same
            // id can overwrite each other's changes.
            XDocument doc = XDocUtil.CreateOrOpenDocument(xmlFilePath);
            AddOrSaveAssetInfo(doc, assetInfo);
            XDocUtil.SaveDocument(doc, xmlFilePath);
        }

        void AddOrSaveAssetInfo(XDocument doc, AssetInfo assetInfo)
        {
            XElement assetsElement = doc.Root;
            if (assetsElement == null)
            {
                assetsElement = new XElement("assets");
                doc.Add(assetsElement);
            }
            // Descendants searches the whole tree, so asset elements nested at any depth are
            // candidates.
            IEnumerable<XElement> assetEleList = assetsElement.Descendants("asset");
            XElement findResult = null;
            foreach (XElement tempAsset in assetEleList)
            {
                AssetInfo tempAssetInfo = tempAsset.GetAssetInfo();
                // All five fields must be equal. For example, a record whose ModificationTime
                // differs from a stored one is appended as a second asset element instead of being
                // merged.
                if (tempAssetInfo.CvcId == assetInfo.CvcId &&
                    tempAssetInfo.Id == assetInfo.Id &&
                    tempAssetInfo.ItemCode == assetInfo.ItemCode &&
                    tempAssetInfo.ModificationTime == assetInfo.ModificationTime &&
                    tempAssetInfo.Title == assetInfo.Title)
                {
                    findResult = tempAsset;
                    break;
                }
            }

            if (findResult == null)
            {
                this.AddAssetInfo(assetInfo, assetsElement);
            }
            else
            {
                this.UpdateAssetInfo(assetInfo, findResult);
            }
        }

        void AddAssetInfo(AssetInfo assetInfo, XElement paretntElement)
        {
            XElement assetElement = new XElement("asset");
            assetElement.SetAttributeValue("cvcId", assetInfo.CvcId);
            assetElement.SetAttributeValue("id", assetInfo.Id);
            assetElement.SetAttributeValue("title", assetInfo.Title);
            assetElement.SetAttributeValue("modificationTime", assetInfo.ModificationTime);
            assetElement.SetAttributeValue("itemCode", assetInfo.ItemCode);
            // Version is written but is not part of the match, so it only changes later through
            // UpdateAssetInfo.
            assetElement.SetAttributeValue("version", assetInfo.Version);
            paretntElement.Add(assetElement);
            this.AddShareds(assetInfo, assetElement);
        }

        void AddShareds(AssetInfo assetInfo, XElement parentElement)
        {
            // A newly created asset element has no shareds child, so this branch always creates
            // one here.
            XElement sharedsElement = parentElement.Descendants("shareds").FirstOrDefault();
            if (sharedsElement == null)
            {
                sharedsElement = new XElement("shareds");
                parentElement.Add(sharedsElement);
            }
            foreach (AssetSharedInfo sharedInfo in assetInfo.SharedInfo)
            {
                XElement sharedElement = new XElement("shared");
                sharedElement.SetAttributeValue("id", sharedInfo.Id);
                sharedElement.SetAttributeValue("creationTime", sharedInfo.CreationTime);
                sharedsElement.Add(sharedElement);
                this.AddImportInfo(sharedInfo, sharedElement);
            }
        }

        void AddImportInfo(AssetSharedInfo sharedInfo, XElement parentElement)
        {
            // Called both for brand-new shared elements and from UpdateShareds for new ones, so
            // the imports element is normally created here.
            XElement importsElement = parentElement.Descendants("imports").FirstOrDefault();
            if (importsElement == null)
            {
                importsElement = new XElement("imports");
                parentElement.Add(importsElement);
            }
            foreach (AssetImportInfo importInfo in sharedInfo.ImportInfo)
            {
                XElement importElement = new XElement("import");
                importElement.SetAttributeValue("id", importInfo.Id);
                importElement.SetAttributeValue("importTime", importInfo.ImportTime);
                importsElement.Add(importElement);
            }
        }

        void UpdateAssetInfo(AssetInfo assetInfo, XElement parentElement)
        {
            AssetInfo tempAssetInfo = parentElement.GetAssetInfo();
            // The stored version is replaced only when it reads "1.0", compared without regard to
            // case; any other stored version is kept even if the incoming one differs.
            if (String.Compare(tempAssetInfo.Version, "1.0", true) == 0)
            {
                parentElement.SetAttributeValue("version", assetInfo.Version);
            }
            this.UpdateShareds(assetInfo, parentElement);
        }

        void UpdateShareds(AssetInfo assetInfo, XElement parentElement)
        {
            XElement sharedsElement = parentElement.Descendants("shareds").FirstOrDefault();
            if (sharedsElement == null)
            {
                sharedsElement = new XElement("shareds");
                parentElement.Add(sharedsElement);
            }
            
            foreach (AssetSharedInfo sharedInfo in assetInfo.SharedInfo)
            {
                // Shared entries are matched by their id attribute as a string. A shared element
                // already present keeps its creationTime, and only its imports are merged.
                XElement targetElement = sharedsElement.Descendants("shared").FirstOrDefault(e => e.Attribute("id").Value == sharedInfo.Id);
                if (targetElement == null)
                {
                    targetElement = new XElement("shared");
                    targetElement.SetAttributeValue("id", sharedInfo.Id);
                    targetElement.SetAttributeValue("creationTime", sharedInfo.CreationTime);
                    sharedsElement.Add(targetElement);
                    this.AddImportInfo(sharedInfo, targetElement);
                }
                else
                {
                    this.UpdateImportInfo(sharedInfo, targetElement);
                }
            }
        }

        void UpdateImportInfo(AssetSharedInfo sharedInfo, XElement parentElement)
        {
            XElement importsElement = parentElement.Descendants("imports").FirstOrDefault();
            if (importsElement == null)
            {
                importsElement = new XElement("imports");
                parentElement.Add(importsElement);
            }
            foreach (AssetImportInfo importInfo in sharedInfo.ImportInfo)
            {
                // Import ids are compared as integers after int.Parse. The search covers every
                // import under this shared element, not just the first imports child, so an id
                // found anywhere is not added again.
                XElement targetElement = parentElement.Descendants("import").FirstOrDefault(e => int.Parse(e.Attribute("id").Value) == importInfo.Id);
                if (targetElement == null)
                {
                    // Existing imports are left untouched, so a changed ImportTime for a known id
                    // is not written.
                    targetElement = new XElement("import");
                    targetElement.SetAttributeValue("id", importInfo.Id);
                    targetElement.SetAttributeValue("importTime", importInfo.ImportTime);
                    importsElement.Add(targetElement);
                }
            }
        }
        #endregion

        #region GetAssetInfo

        IEnumerable<AssetInfo> GetMsAssetInfo(string assetId)
        {
            string xmlFilePath = this.GetAssetXmlFilePath(assetId);
            // A missing file yields an empty sequence; nothing is created on disk by a read, apart
            // from the folder made by GetAssetDirPath.
            if (File.Exists(xmlFilePath))
            {
                XDocument doc = XDocUtil.CreateOrOpenDocument(xmlFilePath);
                XElement assetsElement = doc.Root;
                if (assetsElement == null)
                {
                    // An empty document gets an in-memory root so the loop below runs with no
                    // results; this document is never saved.
                    assetsElement = new XElement("assets");
                    doc.Add(assetsElement);
                }
                IEnumerable<XElement> assetEleList = assetsElement.Descendants("asset");
                using (IEnumerator<XElement> e = assetEleList.GetEnumerator())
                {
                    while (e.MoveNext())
                    {
                        XElement assetElement = e.Current;
                        AssetInfo assetInfo = assetElement.GetAssetInfo();
                        IEnumerable<AssetSharedInfo> shareInfoList = this.GetMsAssetSharedInfo(assetElement);
                        // The nested shared list is fully enumerated here, so each yielded
                        // AssetInfo already carries all its shared and import entries.
                        assetInfo.SharedInfo.AddRange(shareInfoList);
                        yield return assetInfo;
                    }
                }
            }
        }

        IEnumerable<AssetSharedInfo> GetMsAssetSharedInfo(XElement assetElement)
        {
            // Only the first shareds element under the asset is read, which matches the element
            // that the add and update methods write into.
            XElement sharedsElement = assetElement.Descendants("shareds").FirstOrDefault();
            if (sharedsElement != null)
            {
                IEnumerable<XElement> sharedEleList = sharedsElement.Descendants("shared");
                using (IEnumerator<XElement> e = sharedEleList.GetEnumerator())
                {
                    while (e.MoveNext())
                    {
                        XElement sharedElement = e.Current;
                        AssetSharedInfo sharedInfo = sharedElement.GetAssetSharedInfo();
                        IEnumerable<AssetImportInfo> importInfoList = this.GetMsImportInfo(sharedElement);
                        sharedInfo.ImportInfo.AddRange(importInfoList);
                        yield return sharedInfo;
                    }
                }
            }
        }

        IEnumerable<AssetImportInfo> GetMsImportInfo(XElement sharedElement)
        {
            // Reading takes the last imports element, while the writers use the first; with the
            // single imports element they create, both are the same.
            XElement importEle = sharedElement.Descendants("imports").LastOrDefault();
            if (importEle != null)
            {
                IEnumerable<XElement> importElements = importEle.Descendants("import");
                using (IEnumerator<XElement> e = importElements.GetEnumerator())
                {
                    while (e.MoveNext())
                    {
                        XElement importElement = e.Current;
                        AssetImportInfo importInfo = importElement.GetAssetImportInfo();
                        yield return importInfo;
                    }
                }
            }
        }
        #endregion

        #region GetAllAssetId
        IEnumerable<string> GetAllMsAssetId()
        {
            string assetDirPath = this.GetAssetDirPath();
            DirectoryInfo parentDirInfo = new DirectoryInfo(assetDirPath);
            foreach (var tempFileInfo in parentDirInfo.GetFiles())
            {
                // The extension check ignores case, e.g. "A1.XML" yields "A1". Ids are returned as
                // they appear in the file names, so GUID ids come back in the form
                // GetAssetXmlFilePath produced.
                string tempExt = tempFileInfo.Extension.ToLower();
                if (tempExt == ".xml")
                {
                    yield return Path.GetFileNameWithoutExtension(tempFileInfo.Name);
                }
            }
        }
        #endregion
    }
}
