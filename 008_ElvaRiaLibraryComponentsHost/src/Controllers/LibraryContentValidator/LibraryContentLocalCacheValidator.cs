using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Conversion;
using System.IO;

namespace ElvaRia.Library.Components.Host.Controllers.LibraryContentValidator
{
	/// <summary>
	/// This class is used for validating the integrity of local cache files and if necessary, manage the binary files.
	/// </summary>
	class LibraryContentLocalCacheValidator : IDisposable, IServiceProvider, ILibraryContentValidator
	{
		// Keep those settings when creating new managed variables
		#region Fingerprints

		private bool disposed = false;
		private ServiceContainer services;

		private string localCacheServerAddress;
		private string localCacheDirPath;

		private EventHandler<LibraryContentValidatorEventArgs> validatingHandler;
		private EventHandler<LibraryContentValidatorEventArgs> validatedHandler;

		/// <summary>
		/// The file status what this validator is expecting to take care of.
		/// </summary>
		LibraryFileStatus savingStatus;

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

		public LibraryContentLocalCacheValidator(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);

			// savingStatus is both the mask used to read the saved status and the status reported
			// on validation results.
			savingStatus = LibraryFileStatus.CachedLocally;
		}

		~LibraryContentLocalCacheValidator()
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

		/// <summary>
		/// Check if the file status is valid.
		/// </summary>
		/// <param name="fileStatus">File status.</param>
		/// <returns>True if the file status is valid, otherwise false.</returns>
		private bool IsFileStatusValid(LibraryFileStatus fileStatus)
		{
			// Check if this validator can take care of it.
			if ((fileStatus & LibraryFileStatus.CachedLocally) == LibraryFileStatus.CachedLocally)
				return true;

			return false;
		}

		/// <summary>
		/// Get the local cache status already saved for the chapter in the database
		/// </summary>
		/// <param name="chapter">Chapter whose file status is checked</param>
		/// <returns>The saved local cache status, or Zero if none is saved</returns>
		private LibraryFileStatus GetSavedFileStatus(LibraryChapterData chapter)
		{
			// This is the last variable for validating the file status.
			LibraryFileStatus chapterFileStatus = chapter.FileStatus;
			// Mask example: a saved status of Linked | CachedLocally gives CachedLocally. A status
			// without that bit gives Zero.
			LibraryFileStatus savedFileStatus = chapterFileStatus & savingStatus;
			
			return savedFileStatus;
		}

		private bool DoesLocalCacheExist(LibraryChapterData chapter)
		{
			VideoFileInfoManager videoFileInfoManager = this.GetService<VideoFileInfoManager>();
			RecordResolutionResolver recordResolutionResolver = this.GetService<RecordResolutionResolver>();
			
			string localCacheServerAddress = this.localCacheServerAddress;
			int chapterId = chapter.Id;
			string checksum = chapter.Checksum;
			string extension = chapter.FileExtension;

			bool existsData = LibraryContentValidatorUtil.DoesDataExistInLocalCache(
				videoFileInfoManager, recordResolutionResolver,
				localCacheServerAddress, chapterId, checksum, extension);

			return existsData;
		}

		private LibraryFileStatus ValidateLocalCacheStatus(LibraryRecordData record, LibraryChapterData chapter)
		{
			ILibraryContentDeletionReporter deletionReporter = this.GetService<ILibraryContentDeletionReporter>();

			// A missing cache is reported and then thrown. Validate catches this exception type
			// and raises Validated with the error.
			bool existsCache = DoesLocalCacheExist(chapter);
			if (!existsCache)
			{
				// Report the invalid status to the record control
				ProcessStatus processStatus = ProcessStatus.FinishError_CacheLocal_DataAbsent;
				LibraryFileStatus appliedStatus = this.savingStatus;
				string message = ErrorMessageText.NotExistsInLocalCache;
				LibraryContentValidatorUtil.TryReportFileStatusValidationResult(
					deletionReporter, record, chapter, appliedStatus, processStatus, message);

				throw new LibraryContentValidatorException(message);
			}

			return LibraryFileStatus.CachedLocally;
		}

		/// <summary>
		/// Verify the status by getting every file directly from the file system rather than 
		/// relying on database.
		/// </summary>
		/// <param name="record"></param>
		/// <param name="chapter"></param>
		/// <returns></returns>
		private LibraryFileStatus ValidateLocalCacheStatusDirectAccess(LibraryRecordData record, LibraryChapterData chapter)
		{
			ILibraryContentDeletionReporter deletionReporter = this.GetService<ILibraryContentDeletionReporter>();

			VideoFileInfoManager videoFileInfoManager = this.GetService<VideoFileInfoManager>();
			RecordResolutionResolver recordResolutionResolver = this.GetService<RecordResolutionResolver>();

			string localCacheDirPath = this.localCacheDirPath;
			int chapterId = chapter.Id;
			string checksum = chapter.Checksum;
			string extension = chapter.FileExtension;

			// Get a list of local cache files.
			IEnumerable<DataLocations> cacheLocationsHigherToLowerList = 
				LibraryContentValidatorUtil.GetGreaterToEqualLocations(videoFileInfoManager, recordResolutionResolver,
					chapterId, checksum, extension);
			
			// Collects every location tried, up to and including a match, for the error message.
			List<DataLocations> checkedArray = new List<DataLocations>();
			DataLocations? matchedLocation = null;

			foreach (DataLocations location in cacheLocationsHigherToLowerList)
			{
				checkedArray.Add(location);

				LocationCacheResult cacheResult = LibraryContentValidatorUtil.GetLocalCacheFile(
					videoFileInfoManager, recordResolutionResolver,
					localCacheDirPath, chapterId, checksum, extension);

				// A null result is treated like a missing file, and the next location is tried.
				if (cacheResult == null)
					continue;

				bool localDataExists = cacheResult.fileExists;

				if (localDataExists)
				{
					// The first location in list order that has the file wins.
					matchedLocation = location;
					break;
				}
			}

			if (matchedLocation != null)
			{
				// Report the valid status to the record control
				ProcessStatus processStatus = ProcessStatus.FinishSuccess;
				LibraryFileStatus appliedStatus = this.savingStatus;
				string message = null;
				LibraryContentValidatorUtil.TryReportFileStatusValidationResult(
					deletionReporter, record, chapter, appliedStatus, processStatus, message);

				return LibraryFileStatus.CachedLocally;
			}

			// If looped, but still cannot find, throw an exception.
			{
				// Report the invalid status to the record control
				StringBuilder errorMessageBuilder = new StringBuilder();
				// The message is the header line followed by one line per checked location. With
				// an empty list, only the header remains.
				errorMessageBuilder.AppendLine(ErrorMessageText.LocalCacheNotFoundInResolutions);
				foreach (DataLocations checkedLocation in checkedArray)
				{
					errorMessageBuilder.AppendLine(checkedLocation.ToString());
				}

				// Report the invalid status to the record control
				ProcessStatus processStatus = ProcessStatus.FinishError_CacheLocal_DataAbsent;
				LibraryFileStatus appliedStatus = this.savingStatus;
				string message = errorMessageBuilder.ToString();
				LibraryContentValidatorUtil.TryReportFileStatusValidationResult(
					deletionReporter, record, chapter, appliedStatus, processStatus, message);

				throw new LibraryContentValidatorException(message);
			}
		}

		private void SaveValidationResult(int chapterId, LibraryFileStatus fileStatus)
		{
			// Zero carries no status bit, so nothing is written.
			if (fileStatus == LibraryFileStatus.Zero)
				return;

			ILibraryDataWriter writer = this.GetService<ILibraryDataWriter>();
			writer.AddChapterFileStatus(chapterId, fileStatus);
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
		/// Local cache directory path
		/// </summary>
		public string LocalCacheDirPath
		{
			get { return localCacheDirPath; }
			set
			{
				// Unlike the other path setters, a null or empty value is accepted and stored
				// unchanged.
				if (localCacheDirPath != value)
				{
					if (!string.IsNullOrEmpty(value))
						localCacheDirPath = value.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
					else
						localCacheDirPath = value;
				}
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
			return IsFileStatusValid(fileStatus);
		}

		LibraryFileStatus ILibraryContentValidator.Validate(int chapterId)
		{
			// Create the event args which will be set back in this method.
			OnValidating(
				new LibraryContentValidatorEventArgs()
				{
					ChapterId = chapterId,
					ExpectingLibraryFileStatus = savingStatus
				});

			// Get the updated chapter which stores the local file state.
			ILibraryDataReader reader = this.GetService<ILibraryDataReader>();
			LibraryChapterData chapter = reader.GetChapter(chapterId);

			// Check the local cache status in database
			LibraryFileStatus cacheStatus = this.GetSavedFileStatus(chapter);
			// A status already saved in the database is trusted: no cache lookup is done and the
			// event is flagged ValidatedByDatabaseStatus.
			if (cacheStatus != LibraryFileStatus.Zero)
			{
				OnValidated(
					new LibraryContentValidatorEventArgs()
					{
						ChapterId = chapterId,
						ExpectingLibraryFileStatus = savingStatus,
						Valid = true,
						ValidatedByDatabaseStatus = true
					});

				return cacheStatus;
			}

			bool isEnabled = LibraryContentValidatorUtil.IsLocalCacheEnabled();
			// When the local cache is disabled, Validated is raised with neither Valid nor Error
			// set, and nothing is saved.
			if (!isEnabled)
			{
				// Stop validating.
				OnValidated(
					new LibraryContentValidatorEventArgs()
					{
						ChapterId = chapterId,
						ExpectingLibraryFileStatus = savingStatus
					});

				return LibraryFileStatus.Zero;
			}

			int recordDatabaseId = chapter.ParentId;

			// Get the record
			LibraryRecordData record = reader.GetRecord(recordDatabaseId);

			LibraryFileStatus validatedStatus = LibraryFileStatus.Zero;
			// Only LibraryContentValidatorException is caught. Other exceptions propagate without
			// a Validated event.
			try
			{
				// Check the required local cache file in location metadata
				validatedStatus = ValidateLocalCacheStatus(record, chapter);				
				// The status is saved before Validated is raised, so listeners run after the
				// database write.
				SaveValidationResult(chapterId, validatedStatus);

				OnValidated(
					new LibraryContentValidatorEventArgs()
					{
						ChapterId = chapterId,
						ExpectingLibraryFileStatus = savingStatus,
						Progress = 100,
						Valid = true
					});
			}
			catch (LibraryContentValidatorException error)
			{
				OnValidated(
					new LibraryContentValidatorEventArgs()
					{
						ChapterId = chapterId,
						Error = error,
						ExpectingLibraryFileStatus = savingStatus,
						Valid = false
					});
			}

			// After a caught failure this is still Zero, so callers get no status rather than an
			// exception.
			return validatedStatus;
		}

		#endregion
	}
}
