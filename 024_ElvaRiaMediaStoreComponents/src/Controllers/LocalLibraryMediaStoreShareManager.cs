/*
 * Stores and looks up media-store share records in two folders under BinaryDirPath. One is a cache
 * folder of XML files, one per share id, holding shared elements with their asset lists. The other
 * is a working folder whose XML file names begin with an asset id. Lookups try the cache file
 * first and fall back to the working file only when the cache gives nothing, while saving writes
 * only to the cache file, adding shared and asset elements when they are missing. BinaryDirPath
 * must be set before any member that builds a path runs, which the factory does at creation.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using ElvaRia.Components.CommonFolder;
using ElvaRia.Components.CommonFolder.Controllers;
using ElvaRia.Components.CommonFolder.Models;
using ElvaRia.Upload.Components;
using System.Text.RegularExpressions;


namespace ElvaRia.MediaStore.Components.Controllers
{
	/// <summary>
	/// The interface members are implemented explicitly, so callers reach them only through
	/// IMediaStoreSharedManager or IServiceProvider.
	/// </summary>
	internal class LocalLibraryMediaStoreShareManager : IDisposable, IServiceProvider, IMediaStoreSharedManager
	{
		#region Fields
		/// <summary>
		/// Relative to BinaryDirPath; holds the cache XML files, each named after a share id plus
		/// .xml.
		/// </summary>
		private const string SHARED_DIR_PATH = @"Cache\PushTo\MediaStore\Shared";
		/// <summary>
		/// Relative to BinaryDirPath; holds working XML files whose names start with the asset id
		/// they belong to.
		/// </summary>
		private const string WORKING_DIR_PATH = @"Shared\MediaStore";

		private bool disposed;
		private ServiceContainer services;
		#endregion

		#region IDisposable method
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// The disposed flag makes this run once. Both the explicit path and the finalizer path
		/// dispose the service container, and any exception it throws is swallowed.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (!disposed)
			{
				try
				{
					services.Dispose();
				}
				catch { }

				disposed = true;
			}
		}
		#endregion

		#region IServiceProvider method
		/// <summary>
		/// Returns null when no container exists; otherwise the container answers, falling back to
		/// the parent provider given to the constructor.
		/// </summary>
		object IServiceProvider.GetService(Type serviceType)
		{
			if (services != null)
				return services.GetService(serviceType);
			else
				return null;
		}
		#endregion

		#region IMediaStoreSharedManager method
		IEnumerable<AssetInfo> IMediaStoreSharedManager.GetAssetInfo(AssetSharedInfo sharedInfo)
		{
			return GetAssetInfoByShared(sharedInfo);
		}

		AssetSharedInfo IMediaStoreSharedManager.GetSharedInfo(string sharedId)
		{
			return GetMsSharedInfo(sharedId);
		}

		IEnumerable<AssetSharedInfo> IMediaStoreSharedManager.GetSharedInfo()
		{
			// Passes the empty Guid formatted with ToUpper; when that text parses back to
			// Guid.Empty, the working-folder search keeps the pattern that matches every XML file.
			return GetMsSharedInfoFromWorking(Guid.Empty.ToUpper());
		}

		IEnumerable<AssetSharedInfo> IMediaStoreSharedManager.GetSharedInfos(string assetId)
		{
			return GetMsSharedInfoFromWorking(assetId);
		}

		void IMediaStoreSharedManager.SaveSharedInfo(AssetSharedInfo sharedInfo, AssetInfo assetInfo)
		{
			UpdateAssetSharedInfo(sharedInfo, assetInfo);
		}


		/// <summary>
		/// Builds an import context from the package and the media store folder path and hands it
		/// to ShareDataImporter for the copy; the importer is disposed as soon as the call returns.
		/// </summary>
		void IMediaStoreSharedManager.SaveAssetMetadataToShare(ElvaRiaPackageUtil.ClkPackage clkPkg, string baseUrlName, string comment)
		{
			string path = this.BinaryDirPath;
			using (var importer = new ShareDataImporter(null))
			{
				var ctx = new ImportContext
				{
					BaseName = baseUrlName,
					BinaryDirPath = path,
					LocalRefFactor = 9138L,
					Package = clkPkg,
					ShareFolderName = MediaStoreFolder.Instance.Path,
					Comment = comment,
				};

				importer.CopyPackageMetadataToShare(ctx);
			}
		}

		#endregion

		#region Properties
		public string BinaryDirPath { get; set; }
		#endregion

		#region Constructors
		public LocalLibraryMediaStoreShareManager(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);
		}

		~LocalLibraryMediaStoreShareManager()
		{
			Dispose(false);
		}
		#endregion

		#region Private methods
		/// <summary>
		/// Creates the folder when it is absent, so even read-only lookups create the directory
		/// tree under BinaryDirPath.
		/// </summary>
		private string GetSharedDirPath()
		{
			var path = Path.Combine(BinaryDirPath, SHARED_DIR_PATH);
			if (!Directory.Exists(path))
			{
				Directory.CreateDirectory(path);
			}

			return path;
		}

		private string GetWorkingDirPath()
		{
			var path = Path.Combine(BinaryDirPath, WORKING_DIR_PATH);
			if (!Directory.Exists(path))
			{
				Directory.CreateDirectory(path);
			}

			return path;
		}

		private string GetSharedXmlFilePath(string sharedId)
		{
			var sharedPath = GetSharedDirPath();
			return Path.Combine(sharedPath, sharedId + ".xml");
		}

		private string GetWorkingXmlFilePath(string sharedId)
		{
			var workingPath = GetWorkingDirPath();
			return Path.Combine(workingPath, sharedId + ".xml");
		}

		/// <summary>
		/// Chooses the file pattern: a non-empty Guid is matched by its ToUpper text, Guid.Empty
		/// keeps *.xml for all files, and any other text is used as a name prefix as given, e.g.
		/// "abc" gives "abc*.xml". Each matching file yields a record whose id is its name without
		/// extension and whose time is the file's creation time. Results are lazy, so the folder is
		/// read only on enumeration.
		/// </summary>
		private IEnumerable<AssetSharedInfo> GetMsSharedInfoFromWorking(string assetId)
		{
			var dir = GetWorkingDirPath();
			var searchPattern = "*.xml";

			if (Guid.TryParse(assetId, out var parsedAssetId))
			{
				if (parsedAssetId != Guid.Empty)
				{
					searchPattern = $"{parsedAssetId.ToUpper()}*.xml";
				}
			}
			else
			{
				searchPattern = $"{assetId}*.xml";
			}


			var dirInfo = new DirectoryInfo(dir);
			var files = dirInfo.GetFiles(searchPattern);
			foreach (var file in files)
			{
				var sharedId = Path.GetFileNameWithoutExtension(file.Name);
				var creationTime = file.CreationTime;

				yield return new AssetSharedInfo() { CreationTime = creationTime, Id = sharedId };
			}
		}

		/// <summary>
		/// The cache record wins; the working file is consulted only when the cache has no file, no
		/// root or no shared element, and null comes back when neither exists.
		/// </summary>
		private AssetSharedInfo GetMsSharedInfo(string sharedId)
		{
			var info = GetMsSharedInfoFromCache(sharedId);
			if (info != null)
				return info;

			info = GetMsSharedInfoFromWorkingBySharedId(sharedId);
			return info;
		}

		private AssetSharedInfo GetMsSharedInfoFromCache(string sharedId)
		{
			var path = GetSharedXmlFilePath(sharedId);
			if (!File.Exists(path))
				return null;

			var doc = XDocUtil.CreateOrOpenDocument(path);
			if (doc.Root == null)
				return null;

			var root = doc.Root;
			// Takes the last shared element in the file without comparing its id, unlike the asset
			// lookup further down.
			var sharedElement = root.Descendants("shared").LastOrDefault();
			if (sharedElement == null)
				return null;

			var info = sharedElement.GetAssetSharedInfo();
			return info;
		}

		private AssetSharedInfo GetMsSharedInfoFromWorkingBySharedId(string sharedId)
		{
			var path = GetWorkingXmlFilePath(sharedId);
			if (!File.Exists(path))
				return null;

			var fi = new FileInfo(path);

			return new AssetSharedInfo()
			{
				CreationTime = fi.CreationTime,
				Id = sharedId
			};
		}

		/// <summary>
		/// Cache assets take priority: once the cache yields at least one asset, enumeration stops
		/// after it, and only an empty cache result falls through to the working folder.
		/// </summary>
		private IEnumerable<AssetInfo> GetAssetInfoByShared(AssetSharedInfo sharedInfo)
		{
			bool importFromWorking = false;

			var cache = GetAssetInfoBySharedFromCache(sharedInfo);
			foreach (var info in cache)
			{
				if (!importFromWorking)
					importFromWorking = true;

				yield return info;
			}

			if (importFromWorking)
			{
				yield break;
			}

			var working = GetAssetInfoBySharedFromWorking(sharedInfo);
			foreach (var info in working)
			{
				if (!importFromWorking)
					importFromWorking = true;

				yield return info;
			}
		}

		private IEnumerable<AssetInfo> GetAssetInfoBySharedFromCache(AssetSharedInfo sharedInfo)
		{
			var sharedId = sharedInfo.Id;

			var path = GetSharedXmlFilePath(sharedId);
			if (!File.Exists(path))
				yield break;

			var doc = XDocUtil.CreateOrOpenDocument(path);
			var root = doc.Root;
			if (root == null)
				yield break;

			// Takes the last shared element whose id equals the share id; the id attribute's Value
			// is read directly, so each shared element is expected to carry one.
			var sharedElement = root.Descendants("shared")
				.LastOrDefault(e => e.Attribute("id").Value == sharedId);
			if (sharedElement == null)
				yield break;

			var assetsElement = sharedElement.Descendants("assets").FirstOrDefault();
			if (assetsElement == null)
				yield break;

			var assetEnumerator = assetsElement.Descendants("asset");
			foreach (var assetElement in assetEnumerator)
			{
				// Level 2 is passed, but any level above zero gives the same result.
				var assetInfo = assetElement.GetAssetInfo(2);
				yield return assetInfo;
			}
		}

		/// <summary>
		/// Yields one AssetInfo from the working XML. The asset id is the share id's leading
		/// prefix, normalized through ToUpper when it parses as a Guid, and an empty Guid yields
		/// nothing. Item code and title come from the loaded file, CvcId is fixed at 0, and the
		/// given share record is attached.
		/// </summary>
		private IEnumerable<AssetInfo> GetAssetInfoBySharedFromWorking(AssetSharedInfo sharedInfo)
		{
			var assetId = string.Empty;
			var sharedId = sharedInfo.Id;
			var parsedAssetId = GetAssetIdBySharedId(sharedId);
			if (Guid.TryParse(parsedAssetId, out var guid))
			{
				if (guid != Guid.Empty)
					assetId = guid.ToUpper();
				else
					yield break;
			}
			else
			{
				assetId = parsedAssetId;
			}

			var xmlPath = GetWorkingXmlFilePath(sharedId);
			var clk = CLK.LoadXml(xmlPath);

			var assetInfo = new AssetInfo()
			{
				CvcId = 0,
				Id = assetId,
				ItemCode = clk.ItemCode,
				Title = clk.Title,
			};

			assetInfo.SharedInfo.Add(sharedInfo);
			yield return assetInfo;
		}

		/// <summary>
		/// Returns the first run of letters, digits, underscores and hyphens, e.g. "1a2b-3c.v2"
		/// gives "1a2b-3c"; returns null when the id contains none of those characters.
		/// </summary>
		private string GetAssetIdBySharedId(string sharedId)
		{
			var pattern = @"(?<assetId>[\w-]+)";
			var regex = new Regex(pattern, RegexOptions.IgnoreCase);

			var match = regex.Match(sharedId);
			if (match.Success)
				return match.Groups["assetId"].Value;

			return null;
		}


		/// <summary>
		/// Opens the cache file or creates a new document, merges the records into it, then saves
		/// it on every call.
		/// </summary>
		private void UpdateAssetSharedInfo(AssetSharedInfo sharedInfo, AssetInfo assetInfo)
		{
			var sharedId = sharedInfo.Id;

			var xmlPath = GetSharedXmlFilePath(sharedId);
			var doc = XDocUtil.CreateOrOpenDocument(xmlPath);

			UpdateSharedInfo(sharedInfo, assetInfo, doc);
			XDocUtil.SaveDocument(doc, xmlPath);
		}

		private void UpdateSharedInfo(AssetSharedInfo sharedInfo, AssetInfo assetInfo, XDocument doc)
		{
			var sharedId = sharedInfo.Id;
			var creationTime = sharedInfo.CreationTime;
			var root = doc.Root;

			if (root == null)
			{
				// An empty or new document gets a shareds root, so later lookups find the shared
				// elements beneath it.
				root = new XElement("shareds");
				doc.Add(root);
			}

			// An existing shared element is reused as is; creationTime is written only when the
			// element is first created.
			var sharedElement = root.Descendants("shared").LastOrDefault(
					e => e.Attribute("id").Value == sharedId);
			if (sharedElement == null)
			{
				sharedElement = new XElement("shared");
				sharedElement.SetAttributeValue("id", sharedId);
				sharedElement.SetAttributeValue("creationTime", creationTime);
				root.Add(sharedElement);
			}

			UpdateAssetInfo(assetInfo, sharedElement);
		}

		private void UpdateAssetInfo(AssetInfo assetInfo, XElement sharedElement)
		{
			var assetsElement = sharedElement.Descendants("assets").FirstOrDefault();
			if (assetsElement == null)
			{
				assetsElement = new XElement("assets");
				sharedElement.Add(assetsElement);
			}

			// Adds the asset only if no element with the same id exists; an existing asset element
			// keeps its old attributes. A null Title or ItemCode leaves that attribute unwritten,
			// and GetAssetInfo reads it back as null.
			var assetElement = assetsElement.Descendants("asset").LastOrDefault(
				e => e.Attribute("id").Value == assetInfo.Id);
			if (assetElement == null)
			{
				assetElement = new XElement("asset");
				assetElement.SetAttributeValue("id", assetInfo.Id);
				assetElement.SetAttributeValue("cvcId", assetInfo.CvcId);
				assetElement.SetAttributeValue("title", assetInfo.Title);
				assetElement.SetAttributeValue("itemCode", assetInfo.ItemCode);
				assetElement.SetAttributeValue("modificationTime", assetInfo.ModificationTime);

				assetsElement.Add(assetElement);
			}
		}
		#endregion
	}
}
