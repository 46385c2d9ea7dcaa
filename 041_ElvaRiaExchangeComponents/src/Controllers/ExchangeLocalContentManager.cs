/*
 * Keeps per-asset XML records on disk under BinaryDirPath and copies asset packages into the
 * exchange share folder. Each record is {id}.xml in an asset cache folder and can be moved to a
 * legacy folder; AssetExists looks in a separate working folder. Saving loads the record, merges
 * the asset into a matching Asset element with its Import children, and writes the file back.
 * Reading parses the first Asset element through XElementExtension. BinaryDirPath must be set
 * before any call, because every path is built from it and missing folders are created along the
 * way.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElvaRia.Exchange.Components.Controllers
{
    using System.ComponentModel.Design;
    using System.IO;
    using System.Xml.Linq;
    using ElvaRia.Components.CommonFolder;
    using ElvaRia.Components.CommonFolder.Controllers;
    using ElvaRia.Components.CommonFolder.Models;
    using ElvaRia.Upload.Components;
    using ElvaRiaPackageUtil;

    class ExchangeLocalContentManager : IDisposable, IServiceProvider, IExchangeContentManager
    {
        private bool disposed = false;
        private ServiceContainer services;

        /// <summary>
        /// All three folder constants are relative to BinaryDirPath, not absolute paths.
        /// </summary>
        private const string ASSET_DIR_PATH = @"Cache\PushTo\Exchange\Asset";
        private const string LEGACY_ASSET_DIR_PATH = @"Cache\PushTo\Exchange\LegacyAsset";

        private const string WORKING_DIR_PATH = @"Shared\Exchange";

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    // Failures while disposing the container are swallowed and disposed is set
                    // anyway, so later calls do nothing.
                    this.services.Dispose();
                }
                catch
                {
                }

                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        #endregion


        #region IExchangeContentManager Members

        ExchangeAsset IExchangeContentManager.GetAssetInfo(string assetId)
        {
            return this.GetLocalAssetInfo(assetId);
        }

        IEnumerable<ExchangeAsset> IExchangeContentManager.GetAllAssetInfo()
        {
            return this.GetAllLocalAssetInfo();
        }

        void IExchangeContentManager.SaveAssetInfo(ExchangeAsset asset)
        {
            SaveAssetInfoToLocal(asset);
        }

        void IExchangeContentManager.SaveAssetToShare(ExchangeAsset asset, string filePath, bool encrypted, IServiceProvider parentProvider, string comment)
        {
            this.SaveAssetToLocalShare(asset, filePath, encrypted, parentProvider, comment);
        }

        bool IExchangeContentManager.AssetExists(string assetId)
        {
            // Only the working folder is checked, not the asset cache that SaveAssetInfo writes,
            // so a saved record alone does not make this true; building the path also creates the
            // working folder.
            var workingFolderFile = new FileInfo(this.GetWorkingFolderXmlFilePath(assetId));
            return workingFolderFile.Exists;
        }

        void IExchangeContentManager.SaveAssetMetadataToShare(ClkPackage clkPkg, string baseUrlName, string comment)
        {
            // The importer gets a null provider here, while SaveAssetToShare passes the caller's
            // provider through.
            using (var importer = new ShareDataImporter(null))
            {
                var context = new ImportContext();
                context.BaseName = baseUrlName;
                context.BinaryDirPath = this.BinaryDirPath;
                context.LocalRefFactor = 0x20FB;
                context.Package = clkPkg;
                // The target share is the ExchangeFolder singleton's path in every case, whatever
                // BinaryDirPath is.
                context.ShareFolderName = ExchangeFolder.Instance.Path;
                context.Comment = comment;

                importer.CopyPackageMetadataToShare(context);
            }
        }

        #endregion

        #region Content related methods

        ExchangeAsset IExchangeContentManager.GetLegacyAssetInfo(string assetId)
        {
            string legacyAssetInfoFilePath = this.GetLegacyAssetInfoFilePath(assetId);
            FileInfo legacyAssetInfoFile = new FileInfo(legacyAssetInfoFilePath);
            // A zero-length file is treated as absent, so an empty record is never parsed.
            if (!legacyAssetInfoFile.Exists || (legacyAssetInfoFile.Length <= 0))
            {
                return null;
            }

            return this.GetAssetInfoFromXml(legacyAssetInfoFilePath);
        }

        void IExchangeContentManager.MoveToLegacyAssetFolder(string assetId)
        {
            string fromFilePath = GetAssetInfoFilePath(assetId);
            string toFilePath = GetLegacyAssetInfoFilePath(assetId);

            // When there is no current record, nothing moves and any legacy copy is left
            // untouched.
            if (File.Exists(fromFilePath))
            {
                // File.Move throws when the destination exists, so the older legacy copy is
                // deleted first and the new one replaces it.
                if (File.Exists(toFilePath))
                {
                    File.Delete(toFilePath);
                }

                File.Move(fromFilePath, toFilePath);
            }
        }

        /// <summary>
        /// Root for every cache and working path. ExchangeContentManagerFactory sets it at
        /// creation; a null value makes Path.Combine throw.
        /// </summary>
        public string BinaryDirPath { get; set; }

        #endregion

        #region Asset Info

        public ExchangeLocalContentManager(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        ~ExchangeLocalContentManager()
        {
            Dispose(false);
        }

        /// <summary>
        /// The folder is created on demand, so even read-only calls such as GetAssetInfo leave an
        /// empty directory behind.
        /// </summary>
        private string GetAssetInfoDirPath()
        {
            string dirPath = Path.Combine(this.BinaryDirPath, ASSET_DIR_PATH);
            if (!Directory.Exists(dirPath))
            {
                Directory.CreateDirectory(dirPath);
            }

            return dirPath;
        }

        private string GetAssetInfoFilePath(string identifier)
        {
            string dirPath = GetAssetInfoDirPath();
            // The file name is the identifier plus .xml; for example, id 42 maps to
            // BinaryDirPath\Cache\PushTo\Exchange\Asset\42.xml.
            string fileName = string.Format("{0}.xml", identifier);

            return Path.Combine(dirPath, fileName);
        }


        /// <summary>
        /// Only the first Asset element anywhere under the root is returned, even when
        /// AddOrSaveAssetInfo has stored several in one file; parse errors raised in
        /// XElementExtension reach the caller.
        /// </summary>
        private ExchangeAsset GetAssetInfoFromXml(string filePath)
        {
            ExchangeAsset assetInfo = null;
            XDocument doc = XDocUtil.CreateOrOpenDocument(filePath);
            XElement rootElement = doc.Root;
            if (rootElement == null)
            {
                return null;
            }

            XElement assetElement = rootElement.Descendants(XName.Get("Asset")).FirstOrDefault();
            if (assetElement != null)
            {
                assetInfo = XElementExtension.GetAssetInfo(assetElement);
            }

            return assetInfo;
        }

        private ExchangeAsset GetLocalAssetInfo(string assetId)
        {
            string filePath = GetAssetInfoFilePath(assetId);
            FileInfo fileInfo = new FileInfo(filePath);
            if (!fileInfo.Exists || (fileInfo.Length <= 0))
            {
                return null;
            }

            return GetAssetInfoFromXml(filePath);
        }

        /// <summary>
        /// This is an iterator, so nothing runs, not even folder creation, until enumeration
        /// starts; each file is parsed as the caller advances.
        /// </summary>
        private IEnumerable<ExchangeAsset> GetAllLocalAssetInfo()
        {
            string dirPath = this.GetAssetInfoDirPath();
            DirectoryInfo assetInfoFileDir = new DirectoryInfo(dirPath);
            FileInfo[] assetInfoFiles = assetInfoFileDir.GetFiles("*.xml");

            for (int i = 0; i < assetInfoFiles.Length; ++i)
            {
                FileInfo fileInfo = assetInfoFiles[i];
                ExchangeAsset assetInfo = null;
                // A file that fails to parse, such as one with a non-numeric id, is skipped so one
                // bad record does not end the enumeration.
                try
                {
                    assetInfo = this.GetAssetInfoFromXml(fileInfo.FullName);
                }
                catch
                {
                    continue;
                }
                if (assetInfo == null)
                {
                    continue;
                }

                yield return assetInfo;
            }
        }
        #endregion

        #region Local Cache

        /// <summary>
        /// Creates an Assets root when the document has none, then updates the matching Asset
        /// element or appends a new one.
        /// </summary>
        private void AddOrSaveAssetInfo(XDocument doc, ExchangeAsset assetInfo)
        {
            XElement rootElement = doc.Root;

            if (rootElement == null)
            {
                rootElement = new XElement(XName.Get("Assets"));
                doc.Add(rootElement);
            }

            // Descendants finds Asset elements at any depth, including any nested under an Import,
            // and each candidate is fully parsed just to compare four fields.
            var assetElements = rootElement.Descendants(XName.Get("Asset"));

            XElement exiAssetElement = null;
            foreach (var assetElement in assetElements)
            {
                ExchangeAsset exiAsset = XElementExtension.GetAssetInfo(assetElement);
                // All four fields must be equal. For example, id 42 arriving with a new title
                // counts as a different asset and gets its own element in the same file.
                if (exiAsset.Id == assetInfo.Id
                    && exiAsset.CategoryName == assetInfo.CategoryName
                    && exiAsset.BroadcastTime == assetInfo.BroadcastTime
                    && exiAsset.Title == assetInfo.Title)
                {
                    exiAssetElement = assetElement;
                    break;
                }
            }

            // Add asset info.
            if (exiAssetElement == null)
            {
                this.AddAssetInfo(assetInfo, rootElement);
            }
            // Update asset info.
            else
            {
                this.UpdateAssetInfo(assetInfo, exiAssetElement);
            }

             
        }

        /// <summary>
        /// Add a ExchangeAsset info to a xml node.
        /// </summary>
        /// <param name="assetInfo">Info of ExchangeAsset</param>
        /// <param name="parentElement">The xml node under which a asset xml node is created as parent.</param>
        private void AddAssetInfo(ExchangeAsset assetInfo, XElement parentElement)
        {
            // SetAttributeValue drops an attribute whose value is null, so a null title or
            // description is simply absent and reads back as null.
            var assetElement = new XElement(XName.Get("Asset"));
            assetElement.SetAttributeValue(XName.Get("id"), assetInfo.Id);
            assetElement.SetAttributeValue(XName.Get("title"), assetInfo.Title);
            assetElement.SetAttributeValue(XName.Get("broadcastTime"), assetInfo.BroadcastTime);
            assetElement.SetAttributeValue(XName.Get("description"), assetInfo.Description);
            assetElement.SetAttributeValue(XName.Get("channel"), assetInfo.ChannelName);
            assetElement.SetAttributeValue(XName.Get("category"), assetInfo.CategoryName);
            assetElement.SetAttributeValue(XName.Get("region"), assetInfo.RegionName);
            assetElement.SetAttributeValue(XName.Get("version"), assetInfo.Version);

            parentElement.Add(assetElement);

            // Add import info.
            this.AddImportInfo(assetInfo, assetElement);

        }

        /// <summary>
        /// Add ExchangeInstalledAsset info to node which is under the Asset node.
        /// </summary>
        /// <param name="assetInfo">Info of ExchangeAsset</param>
        /// <param name="parentElement">The xml node under which a Imports xml node is created as parent.</param>
        private void AddImportInfo(ExchangeAsset assetInfo, XElement parentElement)
        {
            // A freshly created Asset element has no Imports yet, so one is always created here;
            // duplicate import ids are written as given and filtered only when read back.
            XElement importsElement = parentElement.Descendants(XName.Get("Imports")).FirstOrDefault();
            if (importsElement == null)
            {
                importsElement = new XElement(XName.Get("Imports"));
                parentElement.Add(importsElement);
            }

            foreach (var importInfo in assetInfo.InstalledAssets)
            {
                var importElement = new XElement(XName.Get("Import"));

                importElement.SetAttributeValue(XName.Get("id"), importInfo.Id);
                importElement.SetAttributeValue(XName.Get("importTime"), importInfo.CreationTime);

                importsElement.Add(importElement);
            }
        }

        /// <summary>
        /// Only the version and the imports change on an existing element; title, description,
        /// channel, category and region keep their stored values.
        /// </summary>
        private void UpdateAssetInfo(ExchangeAsset assetInfo, XElement parentElement)
        {
            var existingAssetInfo = XElementExtension.GetAssetInfo(parentElement);

            // Version is overwritten only when the stored one is "1.0", which is also what a
            // missing attribute reads as. A record at "2.0" keeps it even if the new asset says
            // "3.0".
            if (string.Compare(existingAssetInfo.Version, "1.0", ignoreCase: true) == 0)
            {
                parentElement.SetAttributeValue(XName.Get("version"), assetInfo.Version);
            }

            this.UpdateImportInfo(assetInfo, parentElement);
        }

        private void UpdateImportInfo(ExchangeAsset assetInfo, XElement parentElement)
        {
            // New Import elements go into the first Imports element found at any depth below the
            // asset.
            XElement importsElement = parentElement.Descendants(XName.Get("Imports")).FirstOrDefault();
            if (importsElement == null)
            {
                importsElement = new XElement(XName.Get("Imports"));
                parentElement.Add(importsElement);
            }

            foreach (var importInfo in assetInfo.InstalledAssets)
            {
                // The lookup scans every Import below the asset, not only this Imports element. An
                // existing id is left alone, so its importTime is never refreshed and imports are
                // only added, never removed.
                var importElem = parentElement.Descendants(XName.Get("Import")).FirstOrDefault((e) =>
                    {
                        // An Import with no id attribute or a non-numeric id makes this lambda
                        // throw, which aborts the whole save.
                        return (int.Parse(e.Attribute(XName.Get("id")).Value) == importInfo.Id);
                    });

                // add new import
                if (importElem == null)
                {
                    var importElement = new XElement(XName.Get("Import"));

                    importElement.SetAttributeValue(XName.Get("id"), importInfo.Id);
                    importElement.SetAttributeValue(XName.Get("importTime"), importInfo.CreationTime);

                    importsElement.Add(importElement);
                }
            }
        }

        /// <summary>
        /// Save the asset information to a local xml file.
        /// </summary>
        /// <param name="asset">An  ExchangeAsset object. </param>
        private void SaveAssetInfoToLocal(ExchangeAsset asset)
        {
            // A null asset is ignored rather than creating an empty file.
            if (asset == null)
            {
                return;
            }

            // The record file is keyed by the numeric id alone, so assets that differ only in
            // title or category share one file.
            string filePath = this.GetAssetInfoFilePath(asset.Id.ToString());
            XDocument doc = XDocUtil.CreateOrOpenDocument(filePath);

            this.AddOrSaveAssetInfo(doc, asset);

            // Changes exist only in memory until this save, so an exception during the merge
            // leaves the file as it was.
            XDocUtil.SaveDocument(doc, filePath);
        }

        #endregion

        #region Working Folder

        private string GetWorkingFolderDirPath()
        {
            string dirPath = Path.Combine(this.BinaryDirPath, WORKING_DIR_PATH);
            if (!Directory.Exists(dirPath))
            {
                Directory.CreateDirectory(dirPath);
            }

            return dirPath;
        }

        private string GetWorkingFolderXmlFilePath(string assetId)
        {
            var workingFolderDir = this.GetWorkingFolderDirPath();
            return Path.Combine(workingFolderDir, assetId + ".xml");
        }

        private void SaveAssetToLocalShare(ExchangeAsset asset, string filePath, bool encrypted, IServiceProvider parentProvider, string comment)
        {
            string binaryDirPath = this.BinaryDirPath;

            // PackageDataEncrypted is set in the initializer, so it is already in place when
            // ReadClk loads the file; both objects are disposed when the block ends, the importer
            // first.
            using (ClkPackage package = new ClkPackage() { PackageDataEncrypted = encrypted })
            using (ShareDataImporter importer = new ShareDataImporter(parentProvider))
            {
                package.ReadClk(filePath, false);

                ImportContext context = new ImportContext()
                {
                    BaseName = ShareDataImporter.GetFileName(asset.Id.ToString()),
                    BinaryDirPath = binaryDirPath,
                    LocalRefFactor = 0x20FB,
                    Package = package,
                    ShareFolderName = ExchangeFolder.Instance.Path,
                    Comment = comment,
                };


                importer.CopyPackageToShare(context);
            }

        }

        #endregion

        #region Legacy Asset
        /// <summary>
        /// Builds the path the same way as GetAssetInfoFilePath, so an id maps to the same file
        /// name in both folders and MoveToLegacyAssetFolder keeps that name.
        /// </summary>
        private string GetLegacyAssetInfoFilePath(string identifier)
        {
            string dirPath = Path.Combine(this.BinaryDirPath, LEGACY_ASSET_DIR_PATH);
            if (!Directory.Exists(dirPath))
            {
                Directory.CreateDirectory(dirPath);
            }

            string fileName = string.Format("{0}.xml", identifier);

            return Path.Combine(dirPath, fileName);
        }
        #endregion
    }
}
