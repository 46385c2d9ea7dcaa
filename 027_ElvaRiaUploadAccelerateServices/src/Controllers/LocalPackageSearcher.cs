/*
 * Finds package files in a source directory, reads each one with ClkPackage, makes sure every
 * chapter has a checksum, and yields one RepositoryFileInfo for each chapter and data location
 * that FileSyncManager does not report as synced. State is kept in three text files under a "Data"
 * folder in the process's current directory: the package list, the scanned list and the checksum
 * list. The constructor loads all three once, and a search appends to the scanned and checksum
 * files. GetDataStream only knows checksums that GetFiles enumeration has already reached, because
 * streamCreatorList is filled during that enumeration. With caching on, packages are read from
 * temp copies tracked by PackageCacheManager, which is released on Dispose.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Data;
using ElvaRiaPackageUtil;
using ElvaRia.Upload.Components.Conversion;

namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
	/// <summary>
	/// Services are looked up in a child ServiceContainer that falls back to the parent provider
	/// given to the constructor.
	/// </summary>
	internal class LocalPackageSearcher : IDisposable, IServiceProvider, IFileSearcher
	{
		/// <summary>
		/// Folder name and file names, all resolved against the current directory at construction
		/// time.
		/// </summary>
		private const string WORKING_DIR_PATH = "Data";
		private const string PACKAGE_FILE_LIST = "packagelist.txt";
		private const string SCANNED_FILE_LIST = "scannedlist.txt";
		private const string CHECKSUM_LIST = "checksumlist.txt";

		private bool disposed = false;
		private System.ComponentModel.Design.ServiceContainer services;
		private string workingDirPath;
		private List<string> packageFileList;
		/// <summary>
		/// File names of packages already processed. GetPackageFiles skips them, and names are
		/// compared without their directory.
		/// </summary>
		private List<string> scannedFileList;
		/// <summary>
		/// Maps a key such as "a.clk?chapter=3" to that chapter's checksum, as read from or
		/// appended to the checksum list file.
		/// </summary>
		private Dictionary<string, Guid> checksumPathList;
		/// <summary>
		/// Keyed by chapter checksum. When chapters share a checksum, the first registered stream
		/// factory is kept.
		/// </summary>
		private Dictionary<Guid, Func<Stream>> streamCreatorList;
		private PackageCacheManager packageCacheMgr;


		public string SourceDirPath { get; set; }

		public List<DataLocations> Locations { get; set; }

		/// <summary>
		/// When true, each package is copied to a temp file and read from that copy.
		/// </summary>
		public bool PackageFileCachingEnabled { get; set; }


		public LocalPackageSearcher(IServiceProvider parentProvider)
		{
			this.services = new System.ComponentModel.Design.ServiceContainer(parentProvider);
			this.streamCreatorList = new Dictionary<Guid, Func<Stream>>();
			this.packageCacheMgr = new PackageCacheManager(this);

			// The working directory must be set first, because the three list loaders build their
			// paths from workingDirPath.
			this.SetupWorkingDirectory();
			this.SetupPackageFileList();
			this.SetupScannedFileList();
			this.SetupChecksumList();
		}

		~LocalPackageSearcher()
		{
			this.Dispose(false);
		}


		public void Dispose()
		{
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// The disposing flag is not checked, so a finalizer run and an explicit Dispose do the
		/// same work. Each release has its own try, so one failure does not stop the other.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if(!this.disposed)
			{
				try
				{
					this.packageCacheMgr.Dispose();
				}
				catch
				{
				}

				try
				{
					this.services.Dispose();
				}
				catch
				{
				}

				this.disposed = true;
			}
		}

		object IServiceProvider.GetService(Type serviceType)
		{
			if(this.services != null)
			{
				return this.services.GetService(serviceType);
			}

			return null;
		}

		/// <summary>
		/// This is a lazy iterator, so no scanning, checksum work or file writes happen until the
		/// caller enumerates.
		/// </summary>
		IEnumerable<RepositoryFileInfo> IFileSearcher.GetFiles(FileSearchPara para)
		{
			return this.GetPackageFileInfoList(para);
		}

		/// <summary>
		/// Returns null for a checksum not registered yet. Otherwise each call builds a new stream,
		/// which the caller must dispose.
		/// </summary>
		Stream IFileSearcher.GetDataStream(Guid checksum)
		{
			if(this.streamCreatorList.ContainsKey(checksum))
			{
				var streamCreator = this.streamCreatorList[checksum];

				return streamCreator();
			}

			return null;
		}


		private void SetupWorkingDirectory()
		{
			var currentPath = Environment.CurrentDirectory;

			//Create working folder
			var workingDirPath = Path.Combine(currentPath, LocalPackageSearcher.WORKING_DIR_PATH);

			if(!Directory.Exists(workingDirPath))
			{
				Directory.CreateDirectory(workingDirPath);
			}

			this.workingDirPath = workingDirPath;
		}

		private void SetupPackageFileList()
		{
			var packageFileList = new List<string>();
			//Add packages to package list
			var packageListPath = Path.Combine(this.workingDirPath, LocalPackageSearcher.PACKAGE_FILE_LIST);

			if(File.Exists(packageListPath))
			{
				using(var fs = new FileStream(packageListPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
				{
					using(var sr = new StreamReader(fs))
					{
						var line = sr.ReadLine();

						// Reading stops at the first empty line, so entries after a blank line are
						// ignored. Repeated names are kept once.
						while(!string.IsNullOrEmpty(line))
						{
							if(!packageFileList.Contains(line))
							{
								packageFileList.Add(line);
							}

							line = sr.ReadLine();
						}
					}
				}
			}

			this.packageFileList = packageFileList;
		}

		private void SetupScannedFileList()
		{
			var scannedFileList = new List<string>();
			//Add scanned packages to scanned package list
			var scannedFileListPath = Path.Combine(this.workingDirPath, LocalPackageSearcher.SCANNED_FILE_LIST);

			if(File.Exists(scannedFileListPath))
			{
				using(var fs = new FileStream(scannedFileListPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
				{
					using(var sr = new StreamReader(fs))
					{
						var line = sr.ReadLine();

						while(!string.IsNullOrEmpty(line))
						{
							if(!scannedFileList.Contains(line))
							{
								scannedFileList.Add(line);
							}

							line = sr.ReadLine();
						}
					}
				}
			}

			this.scannedFileList = scannedFileList;
		}

		private void SetupChecksumList()
		{
			var checksumPathList = new Dictionary<string, Guid>();
			//Add existing checksum list
			var checksumPath = Path.Combine(this.workingDirPath, LocalPackageSearcher.CHECKSUM_LIST);

			if(File.Exists(checksumPath))
			{
				using(var fs = new FileStream(checksumPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
				{
					using(var sr = new StreamReader(fs))
					{
						var line = sr.ReadLine();

						while(!string.IsNullOrEmpty(line))
						{
							// Each line has the form "name?chapter=N:GUID". Index 0 is the key and
							// index 1 is the checksum. For a repeated key, the first line wins.
							var info = line.Split(new char[] { ':' });
							var path = info[0];
							var checksum = new Guid(info[1]);

							if(!checksumPathList.ContainsKey(path))
							{
								checksumPathList.Add(path, checksum);
							}

							line = sr.ReadLine();
						}
					}
				}
			}

			this.checksumPathList = checksumPathList;
		}

		/// <summary>
		/// Returns Guid.Empty when this file and chapter have no stored checksum.
		/// </summary>
		private Guid GetChecksumFromPath(FileInfo fileInfo, ClkPackage.Chapter chapter)
		{
			var path = this.GetChecksumPath(fileInfo, chapter);

			if(this.checksumPathList.ContainsKey(path))
			{
				return this.checksumPathList[path];
			}

			return Guid.Empty;
		}

		/// <summary>
		/// Hashes only the chapter's byte range, starting at chapter.Location and covering
		/// chapter.Size bytes of the package file.
		/// </summary>
		private Guid CalculateChecksum(FileInfo fileInfo, ClkPackage.Chapter chapter)
		{
			var calculator = this.GetService<CvCalculator>();

			var startLocation = chapter.Location;
			var checksumLen = chapter.Size;

			using(var fs = new FileStream(fileInfo.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
			{
				using(var dataStream = new ContentMappedStream(fs, startLocation, checksumLen))
				{
					var checksum = calculator.MD5Calc(dataStream);

					return checksum;
				}
			}
		}

		/// <summary>
		/// For example, file "a.clk" with chapter 3 gives "a.clk?chapter=3". Only the file name is
		/// used, so with caching on the key carries the temp copy's name.
		/// </summary>
		private string GetChecksumPath(FileInfo fileInfo, ClkPackage.Chapter chapter)
		{
			var path = string.Format("{0}?chapter={1}", fileInfo.Name, chapter.Number);

			return path;
		}

		private string GetChecksumPathInfo(string path, Guid checksum)
		{
			var info = string.Format("{0}:{1}", path, checksum.ToString());

			return info;
		}

		/// <summary>
		/// Checksums are resolved in order: the one stored in the package, then the cached list,
		/// then a fresh calculation. Only freshly calculated values are appended to the list file.
		/// </summary>
		private void LoadChapterChecksum(FileInfo fileInfo, ClkPackage package)
		{
			foreach(var chapter in package.Chapters)
			{
				var checksum = Guid.Empty;
				// The check below decides what happens, not the TryParse result, so a chapter
				// checksum that is unparsable or empty falls through to the lookups.
				GuidUtil.TryParse(chapter.Checksum, out checksum);

				if(checksum == Guid.Empty)
				{
					checksum = this.GetChecksumFromPath(fileInfo, chapter);

					if(checksum != Guid.Empty)
					{
						chapter.Checksum = checksum.ToUpper();
					}
					else
					{
						checksum = this.CalculateChecksum(fileInfo, chapter);

						if(checksum != Guid.Empty)
						{
							chapter.Checksum = checksum.ToUpper();

							this.SaveChecksumPathToFile(fileInfo, chapter, checksum);
						}
					}
				}
			}
		}

		private void SaveChecksumPathToFile(FileInfo fileInfo, ClkPackage.Chapter chapter, Guid checksum)
		{
			var checksumListPath = Path.Combine(this.workingDirPath, LocalPackageSearcher.CHECKSUM_LIST);

			// Append creates the file if it is missing. FileShare.None keeps other writers out
			// while the line is written.
			using(var fs = new FileStream(checksumListPath, FileMode.Append, FileAccess.Write, FileShare.None))
			{
				using(var sw = new StreamWriter(fs))
				{
					var path = this.GetChecksumPath(fileInfo, chapter);
					var checksumPath = this.GetChecksumPathInfo(path, checksum);

					sw.WriteLine(checksumPath);
				}
			}
		}

		private void SaveScannedPackageToFile(FileInfo fileInfo)
		{
			var scannedFileListPath = Path.Combine(this.workingDirPath, LocalPackageSearcher.SCANNED_FILE_LIST);

			using(var fs = new FileStream(scannedFileListPath, FileMode.Append, FileAccess.Write, FileShare.None))
			{
				using(var sw = new StreamWriter(fs))
				{
					sw.WriteLine(fileInfo.Name);
				}
			}
		}

		/// <summary>
		/// Uses the UNC form of SourceDirPath when one can be resolved, and otherwise the path as
		/// given.
		/// </summary>
		private IEnumerable<FileInfo> GetPackageFiles()
		{
			var uncPath = UncPathUtil.GetUncFullPath(this.SourceDirPath);

			if(string.IsNullOrEmpty(uncPath))
			{
				uncPath = this.SourceDirPath;
			}

			//If package file list has not been created yet, scan the folder
			if(this.packageFileList.Count > 0)
			{
				// Names listed in the package file that no longer exist on disk are skipped
				// silently.
				foreach(var fileName in this.packageFileList)
				{
					if(this.scannedFileList.Contains(fileName))
					{
						continue;
					}

					var filePath = Path.Combine(uncPath, fileName);

					if(File.Exists(filePath))
					{
						var fileInfo = new FileInfo(filePath);

						yield return fileInfo;
					}
				}
			}
			else
			{
				// Only the top-level files of the directory are returned, with no extension
				// filter.
				var dir = new DirectoryInfo(uncPath);

				foreach(var fileInfo in dir.GetFiles())
				{
					if(this.scannedFileList.Contains(fileInfo.Name))
					{
						continue;
					}

					yield return fileInfo;
				}
			}
		}

		/// <summary>
		/// Returns null when the source file is gone. If copying fails, the error is logged and the
		/// original file is returned, so the search continues from the source location.
		/// </summary>
		private FileInfo GetWorkingPackageFileInfo(FileInfo packageFileInfo)
		{
			if(!packageFileInfo.Exists)
			{
				return null;
			}

			if(this.PackageFileCachingEnabled)
			{
				try
				{
					//Copy to working local file system
					var fileCtrler = this.GetService<CvTempFileController>();

					var destFilePath = fileCtrler.GetTempFile(packageFileInfo.Extension, false);

					File.Copy(packageFileInfo.FullName, destFilePath);

					this.packageCacheMgr.Add(destFilePath);

					var destFileInfo = new FileInfo(destFilePath);

					return destFileInfo;	
				}
				catch(Exception ex)
				{
					var logWriter = this.GetService<ILogWriter>();
					logWriter.WriteError(ex, string.Format("unable to copy file {0}", packageFileInfo.Name), "{ADA90BA2-598F-4563-9742-61CFD1816FF9}");

					return packageFileInfo;				
				}
			}

			return packageFileInfo;
		}

		/// <summary>
		/// Progress fields change only as the caller pulls results. Completed is set only if
		/// enumeration runs to the end.
		/// </summary>
		private IEnumerable<RepositoryFileInfo> GetPackageFileInfoList(FileSearchPara para)
		{
			var progressInfo = para.ProgressInfo;

			progressInfo.SearchState = FileSearchStates.Initializing;
			progressInfo.Activity = null;
			progressInfo.LastResult = null;

			//Loading package from UNC resource
			progressInfo.SearchState = FileSearchStates.Searching;

			var packageFiles = this.GetPackageFiles();

			foreach(var info in packageFiles)
			{
				// A new object per package gives the stream lambda its own reference to that
				// package's working file.
				var s = new
				{
					fileInfo = this.GetWorkingPackageFileInfo(info)
				};

				//working package file will be null if the package file does not exist
				if(s.fileInfo == null)
				{
					continue;
				}

				using(var package = new ClkPackage())
				{
					package.ReadClk(s.fileInfo.FullName, false);

					progressInfo.Activity = string.Format("Checking {0} online status...", package.Title);

					// A package without chapters is skipped before SaveScannedPackageToFile, so it
					// is never recorded and is read again on every search.
					if(package.Chapters == null || package.Chapters.Count() <= 0)
					{
						continue;
					}

					//Load checksums to the chapters
					this.LoadChapterChecksum(s.fileInfo, package);

					//Check avaiable quality
					var locations = this.GetLocations(package);

					foreach(var chapter in package.Chapters)
					{
						// Starts as null for each chapter. The first location creates the factory
						// and later locations reuse it, so all entries for one chapter share a
						// single delegate.
						Func<Stream> streamCreator = null;

						var s2 = new
						{
							chapter
						};

						var checksum = Guid.Empty;

						if(!GuidUtil.TryParse(s2.chapter.Checksum, out checksum) || checksum == Guid.Empty)
						{
							continue;
						}

						foreach(var location in locations.Distinct())
						{
							var isChapterSync = this.IsChapterSync(s2.chapter, checksum, location, progressInfo);

							var file = new RepositoryFileInfo()
							{
								Checksum = checksum,
								FilePath = string.Format("{0}_{1}{2}", info.FullName, s2.chapter.Number, s2.chapter.Extension),
								Location = location,
								RepositoryType = RepositoryTypes.cvLocalPackageFile,
								StreamCreator = streamCreator ?? (streamCreator = () =>
									{
										// The stream is opened on the working copy, so with
										// caching on it reads the temp file that packageCacheMgr
										// tracks.
										var filePath = s.fileInfo.FullName;
										var startLocation = s2.chapter.Location;
										var checksumLen = s2.chapter.Size;

										var fileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
										var contentStream = new ContentMappedStream(fileStream, startLocation, checksumLen);

										return contentStream;
									}),
								Size = s2.chapter.Size
							};

							progressInfo.LastResult = file;

							// The factory is registered before the sync and validity checks, so
							// GetDataStream can serve chapters that are synced or invalid too.
							if(!this.streamCreatorList.ContainsKey(checksum))
							{
								this.streamCreatorList.Add(checksum, file.StreamCreator);
							}

							if(isChapterSync)
							{
								continue;
							}

							// Validation runs only for chapters that are not synced. Invalid
							// chapters are logged but still registered above.
							if(!this.IsChapterValid(s2.chapter, progressInfo))
							{
								continue;
							}

							var activity = string.Format("{0}, Chapter {1} ({2})", package.Title, s2.chapter.Number, location);
							progressInfo.Activity = activity;

							yield return file;
						}
					}
					
					// Runs only after every chapter of the package has been yielded. If the caller
					// stops mid-package, the package is not recorded and will be scanned again.
					this.SaveScannedPackageToFile(info);
				}
			}

			progressInfo.SearchState = FileSearchStates.Completed;
		}

		/// <summary>
		/// Combines the configured Locations with the package's highest quality and drops
		/// duplicates. It then keeps only values at or below the highest. For example, with values
		/// 1 and 3 configured and 2 as highest, the result is [1, 2].
		/// </summary>
		private List<DataLocations> GetLocations(ClkPackage package)
		{
			var resValidator = this.GetService<RecordResolutionResolver>();
			var highestResolution = resValidator.GetHighestQualityLocation(package);

			//Add available quality
			var locations = new List<DataLocations>();
			if(this.Locations != null)
			{
				locations.AddRange(this.Locations);
			}

			locations.Add(highestResolution);
			locations = locations.Distinct().Where((dl) => dl <= highestResolution).ToList();

			return locations;
		}

		/// <summary>
		/// Asks FileSyncManager whether data with this uppercase checksum is synced and completed
		/// at the given location.
		/// </summary>
		private bool IsChapterSync(ClkPackage.Chapter chapter, Guid checksum, DataLocations location, FileSearchProgress progressInfo)
		{
			progressInfo.Activity = string.Format("Checking {0} (Chapter {1}) online status ({2})...", chapter.Record.Title, chapter.Number, location);

			var fileSync = this.GetService<FileSyncManager>();

			var checksumStr = checksum.ToUpper();
			var isCompleted = true;

			var res = fileSync.IsDataSync(checksumStr, isCompleted, location);

			return res;
		}

		/// <summary>
		/// Rejects a negative chapter offset or a size of zero or less, and reports the reason both
		/// to progress and to the log.
		/// </summary>
		private bool IsChapterValid(ClkPackage.Chapter chapter, FileSearchProgress progressInfo)
		{
			if(chapter.Location < 0)
			{
				var activity = string.Format("location is not valid. {0}, Chapter{1}", chapter.Record.Title, chapter.Number);
				progressInfo.Activity = activity;

				var logWriter = this.GetService<ILogWriter>();
				logWriter.WriteLine(activity);

				return false;
			}

			if(chapter.Size <= 0)
			{
				var activity = string.Format("size is 0. {0}, Chapter{1}", chapter.Record.Title, chapter.Number);
				progressInfo.Activity = activity;

				var logWriter = this.GetService<ILogWriter>();
				logWriter.WriteLine(activity);

				return false;
			}

			return true;
		}
	}
}
