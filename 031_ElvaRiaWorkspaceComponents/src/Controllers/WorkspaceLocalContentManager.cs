/*
 * Keeps workspace asset records and working-folder items on local disk, with every path built from
 * BinaryDirPath, which must be set before any path-building member runs. Asset info is stored as
 * one XML file per id in the asset cache directory. An id that parses as a GUID is turned into its
 * uppercase 32-digit form for the file name, so the hyphenated and plain forms reach the same
 * file. Saving opens or creates that document, then updates a matching Asset element or appends a
 * new one, and writes the file back. Package files and package metadata are passed to
 * ShareDataImporter through an ImportContext aimed at the workspace share folder.
 */
using ElvaRia.Components.CommonFolder;
using ElvaRia.Components.CommonFolder.Controllers;
using ElvaRia.Components.CommonFolder.Models;
using ElvaRia.Upload.Components;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace ElvaRia.Workspace.Components.Controllers {
	internal class WorkspaceLocalContentManager : IDisposable, IServiceProvider, IWorkspaceContentManager {
		private const string ASSET_DIR_PATH = @"Cache\PushTo\Workspace\Asset";
		private const string WORKING_DIR_PATH = @"Shared\Workspace";

		private bool disposed = false;
		/// <summary>
		/// Created with the constructor's provider as parent, so a lookup this container cannot
		/// answer goes on to that parent provider.
		/// </summary>
		private ServiceContainer services;

		#region disposal
		public void Dispose() {
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}

		protected virtual void Dispose(bool disposing) {
			if (!this.disposed) {
				try {
					// Errors are swallowed and the flag is still set, so a second Dispose call
					// does nothing.
					this.services.Dispose();
				} catch {
					// NOTE: don't report problems disposing of local objects
				}

				this.disposed = true;
			}
		}
		#endregion

		#region Service Provider
		object IServiceProvider.GetService(Type serviceType) {
			// Returns null instead of throwing once the container is missing.
			return this.services == null ? null : this.services.GetService(serviceType);
		}
		#endregion

		WorkspaceAsset IWorkspaceContentManager.GetAssetInfo(string assetId) {
			return this.GetLocalAssetInfo(assetId);
		}

		IEnumerable<WorkspaceAsset> IWorkspaceContentManager.GetAllAssetInfo() {
			return this.GetAllLocalAssetInfo();
		}

		void IWorkspaceContentManager.SaveAssetInfo(WorkspaceAsset asset) {
			this.SaveAssetInfoToLocal(asset);
		}

		void IWorkspaceContentManager.SaveAssetToShare(WorkspaceAsset asset, string filePath, bool encrypted, IServiceProvider parentProvider, string comment) {
			this.SaveAssetToLocalShare(asset, filePath, encrypted, parentProvider, comment);
		}

		bool IWorkspaceContentManager.AssetExists(string assetId) {
			// Checks the working-folder XML, not the asset-info cache file. Building the path also
			// creates the working directory if it is absent.
			string filePath = this.GetWorkingFolderXmlFilePath(assetId);
			var fileInfo = new FileInfo(filePath);
			return fileInfo.Exists;
		}

		void IWorkspaceContentManager.UpdateWorkingFolderItem(string assetId) {
			// Returns without saving when no working-folder XML exists for the id.
			var item = this.LoadWorkingFolderItem(assetId);
			if (item != null) {
				string assetFilePath;
				using (var cvCrypto = new ElvaRiaPackageUtil.CvCrypto()) {
					using (var cvCalculator = new ElvaRiaPackageUtil.CvCalculator()) {
						// Each chapter file is decrypted in place, hashed, then encrypted again,
						// so the checksum covers the plain content. Any failure is swallowed per
						// chapter, which leaves that chapter's old checksum and lets the loop go
						// on to the next chapter.
						foreach (var chapter in item.Chapters) {
							try {
								if (null != chapter) {
									assetFilePath = Path.Combine(this.GetWorkingFolderDirPath(), chapter.Path);
									cvCrypto.DecryptFile(assetFilePath);
									chapter.Checksum = cvCalculator.MD5CalcFile(assetFilePath).ToUpper();
									cvCrypto.EncryptFile(assetFilePath);
								}
							} catch {
							}
						}
					}
				}
				// BaseUrl was set to the XML file path in LoadWorkingFolderItem, so this writes
				// the refreshed checksums back to the same file.
				item.Save(item.BaseUrl);
			}
		}

		void IWorkspaceContentManager.SaveAssetMetadataToShare(ElvaRiaPackageUtil.ClkPackage clkPkg, string baseUrlName, string comment) {
			string binaryDirPath = this.BinaryDirPath;
			// The importer gets no parent provider here, unlike in SaveAssetToLocalShare. The
			// caller keeps ownership of clkPkg, and it is not disposed here.
			using (var shareDataImporter = new ShareDataImporter(null)) {
				var importContext = new ImportContext {
					BaseName = baseUrlName,
					BinaryDirPath = binaryDirPath,
					LocalRefFactor = 8379L,
					Package = clkPkg,
					ShareFolderName = WorkspaceFolder.Instance.Path,
					Comment = comment,
				};
				shareDataImporter.CopyPackageMetadataToShare(importContext);
			}
		}

		#region Properties
		public string BinaryDirPath { get; set; }
		#endregion

		public WorkspaceLocalContentManager(IServiceProvider parentProvider) {
			// services used by this controller
			this.services = new ServiceContainer(parentProvider);
		}

		~WorkspaceLocalContentManager() {
			this.Dispose(false);
		}

		#region Asset list operations
		private string GetAssetInfoDirPath() {
			// The directory is created on demand, so callers can always enumerate it or write into
			// it.
			string assetInfoDirPath = Path.Combine(this.BinaryDirPath, ASSET_DIR_PATH);
			if (!Directory.Exists(assetInfoDirPath)) {
				Directory.CreateDirectory(assetInfoDirPath);
			}
			return assetInfoDirPath;
		}

		private string GetAssetInfoFilePath(string assetId) {
			string dirPath, fileName, fileNameWithoutExt;
			Guid guid;
			// normalize id
			{
				fileNameWithoutExt = assetId;
				// For example, "683F9319-136C-4DFE-9206-624ADB0E95EF" gives
				// "683F9319136C4DFE9206624ADB0E95EF.xml". An id that is not a GUID is used
				// verbatim as the file name.
				if (Guid.TryParse(assetId, out guid)) {
					fileNameWithoutExt = guid.ToString("N").ToUpper();
				}
			}
			// build xml file path
			{
				dirPath = this.GetAssetInfoDirPath();
				fileName = string.Format("{0}.xml", fileNameWithoutExt);
			}
			// finished
			return Path.Combine(dirPath, fileName);
		}

		private WorkspaceAsset GetAssetInfoFromXml(string filePath) {
			WorkspaceAsset assetInfo = null;
			var doc = XDocUtil.CreateOrOpenDocument(filePath);
			var rootElem = doc.Root;
			// A document without a root, such as a newly created one, yields no asset.
			if (rootElem == null) return null;
			//
			var assetElem = rootElem.Descendants("Asset").FirstOrDefault();
			if (assetElem != null) {
				assetInfo = assetElem.GetAssetInfo(2);
			}
			return assetInfo;
		}

		private WorkspaceAsset GetLocalAssetInfo(string assetId) {
			WorkspaceAsset assetInfo = null;
			//
			var filePath = this.GetAssetInfoFilePath(assetId);
			var fileInfo = new FileInfo(filePath);
			// A missing or zero-length file gives null without being parsed.
			if (!fileInfo.Exists || fileInfo.Length <= 0L) return null;
			//
			assetInfo = this.GetAssetInfoFromXml(filePath);			
			return assetInfo;
		}

		/// <summary>
		/// Runs as an iterator, so the directory check and the file listing happen only when
		/// enumeration starts. A file that fails to parse is skipped silently rather than ending
		/// the enumeration.
		/// </summary>
		private IEnumerable<WorkspaceAsset> GetAllLocalAssetInfo() {
			var assetDirPath = this.GetAssetInfoDirPath();
			var dirInfo = new DirectoryInfo(assetDirPath);
			// enumerate all files
			var files = dirInfo.GetFiles("*.xml");
			foreach (var file in files) {
				WorkspaceAsset assetInfo = null;
				try {
					assetInfo = this.GetAssetInfoFromXml(file.FullName);
				} catch {
				}
				if (assetInfo != null) {
					yield return assetInfo;
				}
			}
		}

		private void AddOrSaveAssetInfo(XDocument doc, WorkspaceAsset assetInfo) {
			var rootElem = doc.Root;
			// An empty or new document gets an "Assets" root, so the first save of an id creates
			// the whole structure.
			if (rootElem == null) {
				rootElem = new XElement("Assets");
				doc.Add(rootElem);
			}
			//
			// NOTE: we don't care what Guid form, these two are the same thing:
			//		1. "683F9319136C4DFE9206624ADB0E95EF" <-- "683F9319-136C-4DFE-9206-624ADB0E95EF"
			var assetElem = null as XElement;
			//
			var assetElems = rootElem.Descendants("Asset");
			Guid newId;
			// newId is only used in the comparison when this parse succeeded.
			bool newIdIsGUID = Guid.TryParse(assetInfo.Id, out newId);
			foreach (var assetElementCandidate in assetElems) {
				var assetInfoCandidate = assetElementCandidate.GetAssetInfo(2);
				// Ids match ignoring case, or when the stored id equals the hyphenated or
				// unhyphenated form of a GUID id. Title and category must also match, otherwise a
				// new Asset element is added even for the same id.
				if (0 == string.Compare(assetInfoCandidate.Id, assetInfo.Id, true)
					|| (newIdIsGUID
						&& (0 == string.Compare(assetInfoCandidate.Id, newId.ToString(), true)
							|| 0 == string.Compare(assetInfoCandidate.Id, newId.ToString("N"), true))
						)) {
					if (assetInfoCandidate.CategoryName == assetInfo.CategoryName &&
						assetInfoCandidate.Title == assetInfo.Title) {
						assetElem = assetElementCandidate;
						break;
					}
				}
			}
			// add or update asset item
			if (assetElem == null) {
				this.AddAssetInfo(assetInfo, rootElem);
			} else {
				this.UpdateAssetInfo(assetInfo, assetElem);
			}
		}

		private void AddAssetInfo(WorkspaceAsset assetInfo, XElement parentElement) {
			var assetElem = new XElement("Asset");
			assetElem.SetAttributeValue("id", assetInfo.Id);
			assetElem.SetAttributeValue("title", assetInfo.Title);
			assetElem.SetAttributeValue("description", assetInfo.Description);
			assetElem.SetAttributeValue("category", assetInfo.CategoryName);
			assetElem.SetAttributeValue("version", assetInfo.Version);
			parentElement.Add(assetElem);
			// A new Asset element has no Imports child yet, so this always creates one and adds
			// one Import per installed asset.
			this.AddImportInfo(assetInfo, assetElem);
		}

		private void AddImportInfo(WorkspaceAsset assetInfo, XElement parentElement) {
			var importsElem = parentElement.Descendants("Imports").FirstOrDefault();
			if (importsElem == null) {
				importsElem = new XElement("Imports");
				parentElement.Add(importsElem);
			}
			//
			foreach (var importInfo in assetInfo.InstalledAssets) {
				var importElem = new XElement("Import");
				importElem.SetAttributeValue("id", importInfo.Id);
				importElem.SetAttributeValue("importTime", importInfo.CreationTime);
				importsElem.Add(importElem);
			}
		}

		private void UpdateAssetInfo(WorkspaceAsset assetInfo, XElement parentElement) {
			// Only the version changes on update. Title, category and description stay as stored,
			// and title and category already matched.
			parentElement.SetAttributeValue("version", assetInfo.Version);
			this.UpdateImportInfo(assetInfo, parentElement);
		}

		private void UpdateImportInfo(WorkspaceAsset assetInfo, XElement parentElement) {
			var importsElem = parentElement.Descendants("Imports").FirstOrDefault();
			if (importsElem == null) {
				importsElem = new XElement("Imports");
				parentElement.Add(importsElem);
			}
			//
			foreach (var importInfo in assetInfo.InstalledAssets) {
				// The search covers every Import under this Asset element. Existing entries are
				// neither removed nor given a new importTime. Only ids not yet present are
				// appended.
				var importElem = parentElement.Descendants("Import")
					.FirstOrDefault(e => int.Parse(e.Attribute("id").Value) == importInfo.Id); 
				if (importElem == null) {
					importElem = new XElement("Import");
					importElem.SetAttributeValue("id", importInfo.Id);
					importElem.SetAttributeValue("importTime", importInfo.CreationTime);
					importsElem.Add(importElem);
				}
			}
		}


		private void SaveAssetInfoToLocal(WorkspaceAsset asset) {
			if (asset != null) {
				// The file name comes from the asset id, so records for one id accumulate in one
				// file. An entry whose title or category differs is added beside the older one.
				var assetInfoFilePath = this.GetAssetInfoFilePath(asset.Id);
				var doc = XDocUtil.CreateOrOpenDocument(assetInfoFilePath);
				this.AddOrSaveAssetInfo(doc, asset);
				XDocUtil.SaveDocument(doc, assetInfoFilePath);
			}
		}
		#endregion

		private string GetWorkingFolderDirPath() {
			// This is the working folder that the chapter paths and the per-id XML files in
			// UpdateWorkingFolderItem are resolved against.
			string workingFolderDirPath = Path.Combine(this.BinaryDirPath, WORKING_DIR_PATH);
			if (!Directory.Exists(workingFolderDirPath)) {
				Directory.CreateDirectory(workingFolderDirPath);
			}
			return workingFolderDirPath;
		}

		private string GetWorkingFolderXmlFilePath(string assetId) {
			string dirPath, fileName, fileNameWithoutExt;
			Guid guid;
			// normalize id
			{
				fileNameWithoutExt = assetId;
				if (Guid.TryParse(assetId, out guid)) {
					fileNameWithoutExt = guid.ToString("N").ToUpper();
				}
			}
			// build xml file path
			{
				dirPath = this.GetWorkingFolderDirPath();
				fileName = string.Format("{0}.xml", fileNameWithoutExt);
			}
			// finished
			return Path.Combine(dirPath, fileName);
		}

		private void SaveAssetToLocalShare(WorkspaceAsset asset, string filePath, bool encrypted, IServiceProvider parentProvider, string comment) {
			var binaryDirPath = this.BinaryDirPath;
			using (var package = new ElvaRiaPackageUtil.ClkPackage()) {
				package.PackageDataEncrypted = encrypted;
				using (var shareDataImporter = new ShareDataImporter(parentProvider)) {
					package.ReadClk(filePath, false);
					var importContext = new ImportContext {
						BaseName = ShareDataImporter.GetFileName(asset.Id.ToUpper()),
						BinaryDirPath = binaryDirPath,
						LocalRefFactor = 8379L,
						Package = package,
						ShareFolderName = WorkspaceFolder.Instance.Path,
						Comment = comment,
					};
					shareDataImporter.CopyPackageToShare(importContext);
				}
			}
		}

		private global::ElvaRia.Components.CommonFolder.CLK LoadWorkingFolderItem(string assetId) {
			global::ElvaRia.Components.CommonFolder.CLK item = null;
			var filePath = this.GetWorkingFolderXmlFilePath(assetId);
			if (File.Exists(filePath)) {
				// Returns null when the file is missing. BaseUrl records where the item came from
				// for a later Save.
				item = global::ElvaRia.Components.CommonFolder.CLK.LoadXml(filePath);
				item.BaseUrl = filePath;
			}
			return item;
		}

	}
}
