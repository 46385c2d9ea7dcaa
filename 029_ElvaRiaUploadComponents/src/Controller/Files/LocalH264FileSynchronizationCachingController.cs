/*
 * Caches one archived video into a local cache directory, where the file path comes from the
 * upper-cased checksum and a quality location. It then prunes cache files of other qualities and,
 * if asked, the source. BeginProcessTask reads the OnlineDataArchivePara service and passes it to
 * ReplaceOrIgnoreCacheFiles. That method uses the quality ranking and FileSyncManager sync state
 * to choose between copying and removing. A copy moves or copies the source, matches its
 * encryption to EncryptDestinationData and stores a new LibraryDataInfo in para.Destination.
 * Source removal runs last, after the cache file is in place.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Data;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Components.Controller.Files
{
	//Data Archive: Unit "Online" Section
	internal class LocalH264FileSynchronizationCachingController : ProcessControllerInThreadPool
	{
		bool disposed;
		/// <summary>
		/// List position is the quality rank. A location not in the list, such as ORIGINAL, gets
		/// IndexOf -1, so the higher- and lower-quality lookups yield nothing for it.
		/// </summary>
		List<DataLocations> qualityAscendingOrder;//order from lower quality to higher quality

		#region implemented abstract members of ProcessControllerInThreadPool
		protected override void BeginProcessTask()
		{
			// Both checks throw before any file is touched.
			var para = this.GetService<OnlineDataArchivePara>();
			if (para == null)
				throw new Exception("no archive parameter is provided.");
			else if (para.Source == null)
				throw new Exception("no archive source is provided.");
			
			ReplaceOrIgnoreCacheFiles(para);
		}

		protected override void EndProcessTask()
		{
		}
		#endregion


		#region implemented abstract members of ProcessController
		protected override void Dispose(bool disposing)
		{
			if (this.disposed == false)
			{
				this.disposed = true;
			}

			base.Dispose(disposing);
		}
		#endregion


		/// <summary>
		/// Gets or sets the remove cache with lower quality list.
		/// Remove lower quality data including ORIGINAL quality if contained
		/// </summary>
		/// <value>The remove cache with lower quality list.</value>
		public List<DataLocations> RemoveCacheWithLowerQualityList { get; set; }
		public bool RemoveSourceDataAfterCaching { get; set; }
		public bool EncryptDestinationData { get; set; }

		public string LocalCacheRootDirPath { get; set; }

		public LocalH264FileSynchronizationCachingController(IServiceProvider parentProvider)
			: base(parentProvider)
		{
			// By default the cache is encrypted, the source is kept and every lower quality is
			// marked for removal.
			this.qualityAscendingOrder = new List<DataLocations> { DataLocations.WMV_300, 
				DataLocations.MP4_240,
				DataLocations.MP4_360,
				DataLocations.MP4_480,
				DataLocations.MP4_720,
				DataLocations.MP4_1080
			};
			// A separate copy, so callers can edit the removal filter without changing the
			// ranking.
			RemoveCacheWithLowerQualityList = new List<DataLocations>(this.qualityAscendingOrder);
			EncryptDestinationData = true;
			RemoveSourceDataAfterCaching = false;
		}

		~LocalH264FileSynchronizationCachingController()
		{
			Dispose(false);
		}

		/// <summary>
		/// If a higher-quality cache file exists and this location is already synchronized, this
		/// location's cache file is deleted instead of refreshed, and para.Destination is left
		/// unchanged. In every other case the source is copied in.
		/// </summary>
		private void ReplaceOrIgnoreCacheFiles(OnlineDataArchivePara para)
		{
			var hdlrFileSync = this.GetService<FileSyncManager>();

			var checksum = para.Source.Checksum.ToUpper();
			var cachedLocation = para.TargetLocation;

			string localCacheRootDirPath = this.LocalCacheRootDirPath;

			// check higher quality files exists in the local cache
			if (DoesHigherQualityCacheExist(para))
			{
				// check if it has been synchronized
				if (!hdlrFileSync.IsDataSync(checksum, false, cachedLocation))
					CopyToLocalCache(para, localCacheRootDirPath);
				else
					RemoveCacheData(localCacheRootDirPath, checksum, cachedLocation);
			}
			else
				CopyToLocalCache(para, localCacheRootDirPath);


			if (this.RemoveCacheWithLowerQualityList != null && this.RemoveCacheWithLowerQualityList.Count()>0)
			{
				// With the default filter, target MP4_480 yields WMV_300, MP4_240 and MP4_360.
				// Each of those is deleted only if its own sync state reports it as synchronized.
				var lowerQualityLocations = GetLowerQualityLocations(cachedLocation);
				if (lowerQualityLocations != null)
					foreach (var item in lowerQualityLocations)
						if (item == DataLocations.ORIGINAL)
							RemoveCacheData(localCacheRootDirPath, checksum, item);
						else
							if (hdlrFileSync.IsDataSync(checksum, false, item))
							RemoveCacheData(localCacheRootDirPath, checksum, item);
			}

			// lastly removes the original
			if (this.RemoveSourceDataAfterCaching)
				RemoveSourceData(para);
		}

		/// <summary>
		/// Compares UNC paths when GetUncPath returns one, otherwise full local paths. Both are
		/// lower-cased, so differences in letter case alone still count as a match.
		/// </summary>
		private bool AreTheSameUri(Uri source, Uri destination)
		{
			var sourceFile = new FileInfo(source.LocalPath);
			var sourceUNCPath = sourceFile.GetUncPath();
			if (string.IsNullOrEmpty(sourceUNCPath))
				sourceUNCPath = sourceFile.FullName.ToLower();
			else
				sourceUNCPath = sourceUNCPath.ToLower();

			var destinationFile = new FileInfo(destination.LocalPath);
			var destinationUNCPath = destinationFile.GetUncPath();
			if (string.IsNullOrEmpty(destinationUNCPath))
				destinationUNCPath = destinationFile.FullName.ToLower();
			else
				destinationUNCPath = destinationUNCPath.ToLower();

			return (sourceUNCPath == destinationUNCPath);
		}

		/// <summary>
		/// Target MP4_720 checks only the MP4_1080 cache path. Target MP4_1080 checks nothing and
		/// returns false.
		/// </summary>
		private bool DoesHigherQualityCacheExist(OnlineDataArchivePara para)
		{
			var checksum = para.Source.Checksum.ToUpper();
			var cachedLocation = para.TargetLocation;
			string localCacheRootDirPath = this.LocalCacheRootDirPath;

			var higherQualityLocations = GetHigherQualityLocations(cachedLocation);
			if (higherQualityLocations != null)
				foreach (var item in higherQualityLocations)
				{
					var checksumOfHigherQualityCachingFilePath = FilePathFinder.GetCachedFilePath(localCacheRootDirPath, checksum, item);
					if (File.Exists(checksumOfHigherQualityCachingFilePath))
						return true;
				}
			return false;

		}

		private void CopyToLocalCache(OnlineDataArchivePara para, string localCacheRootDirPath)
		{
			var source = para.Source;
			var cachedLocation = para.TargetLocation;

			var checksum = source.Checksum.ToUpper();
			var sourceFileUri = source.Uri;
			var id = source.ID;

			string destinationFilePath = FilePathFinder.GetCachedFilePath(localCacheRootDirPath, checksum, cachedLocation);
			CvTempFileController.CreateDirectoryIfNotExists(Path.GetDirectoryName(destinationFilePath));
			var destinaitionFileUri = GetFileUri(destinationFilePath);
			// Skipped when the source already is the cache file. Otherwise the delete below would
			// destroy the only copy before the copy or move runs.
			if (!AreTheSameUri(sourceFileUri, destinaitionFileUri))
			{
				var sourceFilePath = sourceFileUri.LocalPath;
				var destinationFile = destinaitionFileUri.LocalPath;
				// The existing file is cleared first, because File.Copy and File.Move without
				// overwrite throw if the target exists.
				if (File.Exists(destinationFile))
					File.Delete(destinationFile);
				// Moves only when this controller removes sources and the parameter does not ask
				// to keep them. Otherwise it copies.
				if (this.RemoveSourceDataAfterCaching && !para.KeepSourceDataAfterCaching)
					File.Move(sourceFilePath, destinationFile);
				else
					File.Copy(sourceFilePath, destinationFile);
				EncapsulateDestinationData(para, destinationFile);
			}

			// Built even when the copy was skipped. Encrypted reports the configured setting, not
			// a check of the file.
			var destination = new LibraryDataInfo
			{
				Checksum = source.Checksum,
				Encrypted = this.EncryptDestinationData,
				ID = id,
				Size = source.Size,
				Uri = destinaitionFileUri
			};
			para.Destination = destination;
		}

		private Uri GetFileUri(string filePath)
		{
			var f = new FileInfo(filePath);
			var uncPath = f.GetUncPath();
			if (string.IsNullOrEmpty(uncPath))
				return new Uri(f.FullName);
			else
				return new Uri(uncPath);
		}

		/// <summary>
		/// The file is changed only when the source state differs from EncryptDestinationData.
		/// Encrypted source with encryption wanted, or plain source with plain wanted, stays as it
		/// is.
		/// </summary>
		private void EncapsulateDestinationData(OnlineDataArchivePara para, string destinationFilePath)
		{
			if (para.Source.Encrypted)
			{
				// only decrypts when is not supposed to encrypt the cached data
				if (!EncryptDestinationData)
					using (var hdlrCvCrypto = new CvCrypto())
						hdlrCvCrypto.DecryptFile(destinationFilePath);
			}
			else
			{
				// only encrypts when supposed to encrypt the cached data
				if (EncryptDestinationData)
					using (var hdlrCvCrypto = new CvCrypto())
						hdlrCvCrypto.EncryptFile(destinationFilePath);
			}
		}

		/// <summary>
		/// The result is an iterator, so it is never null. MP4_360 (index 2) yields MP4_480,
		/// MP4_720 and MP4_1080.
		/// </summary>
		private IEnumerable<DataLocations> GetHigherQualityLocations(DataLocations location)
		{
			int iStart = qualityAscendingOrder.IndexOf(location);
			if (iStart >= 0)
			for (int i = (iStart + 1); i < qualityAscendingOrder.Count; i++)
				yield return qualityAscendingOrder[i];
		}

		private IEnumerable<DataLocations> GetLowerQualityLocations(DataLocations location)
		{
			int iEnd = qualityAscendingOrder.IndexOf(location);
			// iEnd > 0 rules out both the lowest quality and unlisted locations.
			if (iEnd > 0)
			for (int i = 0; i < iEnd; i++)
			{
				var item = qualityAscendingOrder[i];
				if (!this.RemoveCacheWithLowerQualityList.Contains(item))
					continue;
				yield return item;

			}
		}

		/// <summary>
		/// Unlike the pruning in ReplaceOrIgnoreCacheFiles, this deletes every filtered lower
		/// quality without checking its sync state.
		/// </summary>
		private void RemoveLowerQualityCacheFiles(OnlineDataArchivePara para)
		{
			var checksum = para.Source.Checksum.ToUpper();
			var higherQualityLocation = para.TargetLocation;

			var lowerQualityLocations = GetLowerQualityLocations(higherQualityLocation);
			if (lowerQualityLocations != null)
				foreach (var item in lowerQualityLocations)
					RemoveCacheData(this.LocalCacheRootDirPath, checksum, item);
		}

		private void RemoveCacheData(string localCacheDataPath, string checksum, DataLocations lowerQualityLocations)
		{
			var cachingLowerQualityFilePath = FilePathFinder.GetCachedFilePath(localCacheDataPath, checksum, lowerQualityLocations);
			// A missing file is a silent no-op.
			if (File.Exists(cachingLowerQualityFilePath))
				File.Delete(cachingLowerQualityFilePath);
		}

		private void RemoveSourceData(OnlineDataArchivePara para)
		{
			var cachedFileUri = GetFileUri(FilePathFinder.GetCachedFilePath(this.LocalCacheRootDirPath, para.Source.Checksum.ToUpper(), para.TargetLocation));
			// Not deleted if the source is the cache file itself, which is the case when the
			// source was moved there or already lay at the cache path.
			if (!para.KeepSourceDataAfterCaching && File.Exists(para.Source.Uri.LocalPath)
				&& !AreTheSameUri(para.Source.Uri, cachedFileUri))
				File.Delete(para.Source.Uri.LocalPath);
		}
	}
}
