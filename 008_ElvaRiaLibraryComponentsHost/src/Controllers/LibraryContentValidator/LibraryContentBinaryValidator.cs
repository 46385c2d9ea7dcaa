/*
 * Checks that a chapter's encrypted binary file is present in the binary directory and fills in
 * any missing chapter metadata. Validate reads the chapter, fails when the file is missing or
 * empty, and decides via ShouldFillInfo whether anything is missing. FillInfo then computes the
 * checksum from a decrypted temporary copy. It fills video details first from the local cache
 * server and only falls back to analysing the decrypted copy if they are still incomplete.
 * Services are resolved through a ServiceContainer chained to the parent provider, and the path
 * and address fields must be set through the properties before Validate is called.
 */
using System;
using System.Linq;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.FFProbe;
using ElvaRia.Upload.Components.Net;
using System.Net;
using System.IO;
using ElvaRia.Upload.Components.Controller.Files;
using ElvaRiaPackageUtil;

namespace ElvaRia.Library.Components.Host.Controllers.LibraryContentValidator
{
	/// <summary>
	/// This class is used for validating the integrity of binary files and if necessary, manage the binary files.
	/// </summary>
	class LibraryContentBinaryValidator : IDisposable, IServiceProvider, ILibraryContentValidator
	{
		// Keep those settings when creating new managed variables
		#region Fingerprints

		private bool disposed = false;
		/// <summary>
		/// Child container built on the parent provider, so a lookup that is not registered here
		/// falls through to the parent.
		/// </summary>
		private ServiceContainer services;

		private string localCacheServerAddress;
		private string binaryDirPath;
		private string localCacheDirPath;

		/// <summary>
		/// Backing delegates for the explicitly implemented Validating and Validated events.
		/// </summary>
		private EventHandler<LibraryContentValidatorEventArgs> validatingHandler;
		private EventHandler<LibraryContentValidatorEventArgs> validatedHandler;

		/// <summary>
		/// The file status what this validator is expecting to take care of.
		/// </summary>
		LibraryFileStatus expectingStatus;

		#endregion

		#region Constructor & Destructor & Dispose

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		protected virtual void Dispose(bool disposing)
		{
			if (!disposed)
			{
				// Exceptions from disposing the container are swallowed, and disposed is set
				// either way, so a second call does nothing.
				try { services.Dispose(); }
				catch { }

				disposed = true;
			}
		}

		object IServiceProvider.GetService(Type serviceType)
		{
			if (services != null)
				return services.GetService(serviceType);

			return null;
		}

		public LibraryContentBinaryValidator(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);

			// Only reported in the event args; Validate's return value does not depend on it.
			expectingStatus = LibraryFileStatus.Linked;
		}

		~LibraryContentBinaryValidator()
		{
			Dispose(false);
		}

		#endregion

		#region Event Firer

		private void OnValidating(LibraryContentValidatorEventArgs e)
		{
			if (this.validatingHandler != null)
				this.validatingHandler(this, e);
		}

		private void OnValidated(LibraryContentValidatorEventArgs e)
		{
			if (this.validatedHandler != null)
				this.validatedHandler(this, e);
		}

		#endregion

		#region Private Methods

		private string GetChapterFilePath(LibraryChapterData chapter)
		{
			string contentDirPath = this.binaryDirPath;
			int chapterId = chapter.Id;
			string extension = chapter.FileExtension;

			if (string.IsNullOrEmpty(extension))
				throw new Exception(ErrorMessageText.ChapterFileExtensionNotFound);

			// The extension is appended verbatim. For example, a binaryDirPath of "D:\Lib\", id 42
			// and ".mp4" give "D:\Lib\Files\42.mp4". The setter's trailing separator keeps the
			// "Files" segment joined correctly.
			string fileName = string.Format("{0}{1}{2}{3}", contentDirPath, "Files\\", chapterId, extension);

			return fileName;
		}

		private bool DoesFileExists(LibraryChapterData chapter)
		{
			string fileName = GetChapterFilePath(chapter);
			FileInfo chapterFileInfo = new FileInfo(fileName);

			// A zero-length file is treated the same as a missing one.
			if (!chapterFileInfo.Exists || chapterFileInfo.Length <= 0)
				return false;

			return true;
		}

		/// <summary>
		/// Check if the file status is valid.
		/// </summary>
		/// <param name="fileStatus">File status.</param>
		/// <returns>True if the file status is valid, otherwise false.</returns>
		private bool IsFileStatusValid(LibraryFileStatus fileStatus)
		{
			return true;
		}

		private bool ShouldFillInfoChecksum(LibraryChapterData chapter)
		{
			string checksum = chapter.Checksum;
			if (string.IsNullOrEmpty(checksum))
				return true;

			return false;
		}

		private bool ShouldFillInfoVideoFileInfo(LibraryChapterData chapter)
		{
			string checksum = chapter.Checksum;

			VideoFileInfoManager manager = this.GetService<VideoFileInfoManager>();

			VideoFileInfo info = manager.GetVideoFileInfo(checksum);
			// Width is not checked here. A record counts as incomplete when it is absent, has no
			// extension or has a non-positive height.
			if (info == null || string.IsNullOrEmpty(info.Extension) || info.Height <= 0)
				return true;

			return false;
		}

		private bool ShouldFillInfo(LibraryChapterData chapter)
		{
			// Checked up front so a chapter without an extension fails before any service lookup.
			// GetChapterFilePath would throw the same error later.
			string extension = chapter.FileExtension;
			if (string.IsNullOrEmpty(extension))
				throw new Exception(ErrorMessageText.ChapterFileExtensionNotFound);

			if (ShouldFillInfoChecksum(chapter))
				return true;

			if (ShouldFillInfoVideoFileInfo(chapter))
				return true;

			return false;
		}

		private string CreateTemporaryFile(LibraryChapterData chapter)
		{
			string chapterFilePath = GetChapterFilePath(chapter);

			string tempFileExtension = Path.GetExtension(chapterFilePath);

			string tempDirPath = Path.Combine(Path.GetTempPath(), "ElvaRia\\Temp\\");
			string tempFileGuid = System.Guid.NewGuid().ToUpper() + tempFileExtension;
			string tempFilePath = Path.Combine(tempDirPath, tempFileGuid);

			try
			{
				if (!Directory.Exists(tempDirPath))
					Directory.CreateDirectory(tempDirPath);

				// Work happens on a copy so that the decryption acts on the copy's path and the
				// stored file is left as is.
				System.IO.File.Copy(chapterFilePath, tempFilePath);

				// Decrypt the encrypted file
				using (CvCrypto cvCrypto = new CvCrypto())
				{
					cvCrypto.DecryptFile(tempFilePath);
				}

				return tempFilePath;
			}
			catch
			{
				// Removes a partial copy left by a failed copy or decryption, then rethrows the
				// original exception.
				try
				{
					if (File.Exists(tempFilePath))
						File.Delete(tempFilePath);
				}
				catch
				{
				}

				throw;
			}
		}

		private void FillInfoChecksum(LibraryChapterData chapter, string filePath)
		{
			// The checksum is taken from the decrypted content. It is written to the database and
			// also cached on the chapter, because the video info steps that follow look records up
			// by it.
			ILibraryDataWriter writer = this.GetService<ILibraryDataWriter>();

			using (CvCalculator cvCalculator = new CvCalculator())
			{
				int chapterId = chapter.Id;
				string checksum = cvCalculator.MD5CalcFile(filePath);

				writer.UpdateChapterChecksum(chapterId, checksum);

				// Update the cached information in chapter
				chapter.Checksum = checksum;
			}
		}

		private void FillInfoVideoFileInfo(LibraryChapterData chapter, string filePath)
		{
			string checksum = chapter.Checksum;

			var videoFileInfoControl = this.GetService<VideoFileInfoController>();
			videoFileInfoControl.AnalyzeVideoFile(filePath, checksum);
		}

		private void FillInfoVideoFileInfoServerService(LibraryChapterData chapter)
		{
			IFfProbeMediaReader ffProbeReader = this.GetService<IFfProbeMediaReader>();
			IWebProxy webProxy = this.GetService<IWebProxy>();
			VideoFileInfoManager videoFileInfoManager = this.GetService<VideoFileInfoManager>();

			// Each missing piece is fetched in turn: extension, then length, then width and
			// height. Any failure returns before SetVideoFileInfo, so nothing gathered in this
			// call is saved.
			string serverAddress = this.localCacheServerAddress;
			int chapterId = chapter.Id;
			string extension = chapter.FileExtension;

			string checksum = chapter.Checksum;

			VideoFileInfo oldInfo = videoFileInfoManager.GetVideoFileInfo(checksum);
			if (oldInfo == null)
			{
				oldInfo = new VideoFileInfo()
				{
					Checksum = checksum,
				};
			}

			if (string.IsNullOrEmpty(oldInfo.Extension))
			{
				if (string.IsNullOrEmpty(extension))
					return;
				oldInfo.Extension = extension;
			}

			long length = oldInfo.Length;
			if (length <= 0)
			{
				Uri serverBinaryUri = LibraryContentValidatorUtil.GetBinaryUri(
					serverAddress, chapterId, extension);
				UriData binaryData = WebRequestUtil.GetUriData(webProxy, serverBinaryUri, null, null);
				// Only existence and length are needed, so the response stream is closed right
				// away.
				if (binaryData != null && binaryData.Stream != null) binaryData.Stream.Close();
				if (binaryData == null || !binaryData.Exists || binaryData.Length <= 0)
					return;

				length = binaryData.Length;
				oldInfo.Length = length;
			}

			int width = oldInfo.Width;
			int height = oldInfo.Height;
			if (width <= 0 || height <= 0)
			{
				// Retrieve information from the server
				FfProbeResult ffProbeResult = LibraryContentValidatorUtil.
					GetBinaryFfProbeResultInStream(webProxy, ffProbeReader,
						serverAddress, chapterId, extension);
				if (ffProbeResult == null)
					return;

				// Width is stored on the record before height is checked, but an early return
				// still discards it because the record is never saved.
				width = LibraryContentValidatorUtil.GetVideoWidth(ffProbeResult);
				if (width <= 0)
					return;
				oldInfo.Width = width;

				height = LibraryContentValidatorUtil.GetVideoHeight(ffProbeResult);
				if (height <= 0)
					return;
				oldInfo.Height = height;
			}

			// If it comes here, all information should be retrieved successfully.
			videoFileInfoManager.SetVideoFileInfo(oldInfo);
		}

		/// <summary>
		/// Set the chapter the default value for the required parameters.
		/// </summary>
		/// <param name="chapter"></param>
		private void FillInfo(LibraryChapterData chapter)
		{
			string tempFilePath = null;
			try
			{
				// Ensures at most one decrypted copy is created per FillInfo call and shared by
				// both steps.
				bool needsTempFile = false;

				// Fill in the information from the local binary file
				#region Fill in the information from the local binary file

				if (ShouldFillInfoChecksum(chapter))
				{
					// Create a temporary file
					tempFilePath = CreateTemporaryFile(chapter);
					needsTempFile = true;

					// Fill in the checksum information
					FillInfoChecksum(chapter, tempFilePath);					
				}

				#endregion

				// Fill in the information from the server
				#region Fill in the information from the server

				if (ShouldFillInfoVideoFileInfo(chapter))
				{
					// Server lookup is tried first. The local temp-file analysis runs only if the
					// check still reports missing data afterwards.
					FillInfoVideoFileInfoServerService(chapter);

					if (ShouldFillInfoVideoFileInfo(chapter))
					{
						if (!needsTempFile)
						{
							// Create a temporary file
							tempFilePath = CreateTemporaryFile(chapter);
							needsTempFile = true;
						}

						// Runs with the copy from the checksum step if one was made; otherwise it
						// uses the copy created just above.
						FillInfoVideoFileInfo(chapter, tempFilePath);
					}
				}

				#endregion
			}
			finally
			{
				// Delete the temporary file.
				try
				{
					// Runs on success and on failure, and delete errors are ignored so they cannot
					// hide the original exception.
					if (!string.IsNullOrEmpty(tempFilePath) && File.Exists(tempFilePath))
						File.Delete(tempFilePath);
				}
				catch
				{ }
			}
		}

		#endregion

		#region Local Properties

		/// <summary>
		/// Local cache server address
		/// </summary>
		public string LocalCacheServerAddress
		{
			get { return localCacheServerAddress; }
			set
			{
				if (string.IsNullOrEmpty(value))
					throw new ArgumentException("local cache server address cannot be empty.");

				if (localCacheServerAddress != value)
					localCacheServerAddress = value.TrimEnd(Path.AltDirectorySeparatorChar);
			}
		}

		/// <summary>
		/// Binary directory path
		/// </summary>
		public string BinaryDirPath
		{
			get { return binaryDirPath; }
			set
			{
				if (string.IsNullOrEmpty(value))
					throw new ArgumentException("Binary directory path cannot be empty.");

				if (binaryDirPath != value)
					binaryDirPath = value.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
			}
		}

		/// <summary>
		/// Local cache directory path
		/// </summary>
		public string LocalCacheDirPath
		{
			get { return localCacheDirPath; }
			set
			{
				if (string.IsNullOrEmpty(value))
					throw new ArgumentException("Local cache directory path cannot be empty.");

				if (localCacheDirPath != value)
					localCacheDirPath = value.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
			}
		}

		#endregion

		#region ILibraryContentValidator Members

		event EventHandler<LibraryContentValidatorEventArgs> ILibraryContentValidator.Validating
		{
			add { this.validatingHandler += value; }
			remove { this.validatingHandler -= value; }
		}

		event EventHandler<LibraryContentValidatorEventArgs> ILibraryContentValidator.Validated
		{
			add { this.validatedHandler += value; }
			remove { this.validatedHandler -= value; }
		}

		bool ILibraryContentValidator.IsValid(LibraryFileStatus fileStatus)
		{
			// IsFileStatusValid returns true unconditionally, so this validator accepts any
			// status.
			return IsFileStatusValid(fileStatus);
		}

		LibraryFileStatus ILibraryContentValidator.Validate(int chapterId)
		{
			// Create the event args which will be set back in this method.
			OnValidating(
				new LibraryContentValidatorEventArgs()
				{
					ChapterId = chapterId,
					ExpectingLibraryFileStatus = expectingStatus
				});

			// Get the updated chapter which stores the local file state.
			ILibraryDataReader reader = this.GetService<ILibraryDataReader>();
			// The chapter is read fresh from the database on each call rather than cached.
			LibraryChapterData chapter = reader.GetChapter(chapterId);

			// Check if the file exists.
			bool doesFileExists = DoesFileExists(chapter);
			if (!doesFileExists)
			{
				// If the file does NOT exist, throw an exception.
				FileNotFoundException immediatedException = new FileNotFoundException(ErrorMessageText.ChapterFileNotFound);

				// Listeners receive the failure before the exception propagates to the caller.
				OnValidated(
					new LibraryContentValidatorEventArgs()
					{
						ChapterId = chapterId,
						Error = immediatedException,
						ExpectingLibraryFileStatus = expectingStatus,
						Valid = false
					});

				// Thrown rather than returned, so the caller must handle a missing file itself.
				throw immediatedException;
			}

			// Check if the required information is stored
			bool shouldFillInfo = ShouldFillInfo(chapter);
			// Nothing is missing, so no temp file is made and no server call happens.
			if (!shouldFillInfo)
			{
				OnValidated(
					new LibraryContentValidatorEventArgs()
					{
						ChapterId = chapterId,
						ExpectingLibraryFileStatus = expectingStatus,
						Progress = 100,
						Valid = true
					});

				// Linked, but nothing needs to be updated, return Zero value.
				return LibraryFileStatus.Zero;
			}

			// Exceptions from FillInfo propagate out of Validate without a Validated event being
			// raised.
			FillInfo(chapter);

			OnValidated(
				new LibraryContentValidatorEventArgs()
				{
					ChapterId = chapterId,
					ExpectingLibraryFileStatus = expectingStatus,
					Progress = 100,
					Valid = true
				});

			// Both successful paths return Zero, so this validator never reports a status to be
			// saved.
			return LibraryFileStatus.Zero;
		}
		#endregion
	}
}
