using System;
using System.ComponentModel.Design;
using System.Linq;
using System.Threading;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ModelControllers;

using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Host;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Controllers
{
	/// <summary>
	///		Library data manager.
	/// </summary>
	internal class LibraryDataModelManager : IDisposable, IServiceProvider, ILibraryDataManager
	{
		#region Private fields

		private bool disposed; // To detect redundant calls

		private ServiceContainer services;

		private EventHandler<LibraryDataManagerEventArgs> processStartedEventHandler;

		private EventHandler<LibraryDataManagerEventArgs> processCompletedEventHandler;

		private EventHandler<LibraryDataManagerEventArgs> processAbortedEventHandler;

		private ILibraryContentValidator libraryContentValidator;

		#endregion

		#region Public methods and operators

		/// <summary>
		///		Implement IDisposable.
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			// Cleanup has already run here, so the finalizer is suppressed to keep it from running
			// Dispose(false) later.
			GC.SuppressFinalize(this);
		}

		#endregion

		#region Methods and operators

		/// <summary>
		///		Dispose the implementation.
		/// </summary>
		/// <param name="disposing">
		///		<c>true</c> if disposing, otherwise <c>false.</c>.
		/// </param>
		protected virtual void Dispose(bool disposing)
		{
			// The flag makes a second Dispose call do nothing, including the call from the
			// finalizer.
			if (!disposed)
			{
				if (disposing)
				{
					libraryContentValidator.Validated -= libraryContentValidator_Validated;
					libraryContentValidator.Validating -= libraryContentValidator_Validating;
				}

				try
				{
					// Errors from disposing the container are swallowed, so the instance is still
					// marked disposed.
					services.Dispose();
				}
				catch { }

				disposed = true;
			}
		}

		/// <summary>
		///		Gets the implementation of service type.
		/// </summary>
		/// <param name="serviceType">
		///		The service type.
		/// </param>
		/// <returns>
		///		The implementation of service type.
		/// </returns>
		object IServiceProvider.GetService(Type serviceType)
		{
			// Lookups delegate to the container, which falls back to the parent provider for
			// services it does not hold itself.
			if (services != null)
			{
				return services.GetService(serviceType);
			}
			else
			{
				return null;
			}
		}

		#endregion

		#region Explicit interface implementation for ILibraryDataManager

		/// <summary>
		///		Event raised when the process is started.
		/// </summary>
		event EventHandler<LibraryDataManagerEventArgs> ILibraryDataManager.ProcessStarted
		{
			add { processStartedEventHandler += value; }
			remove { processStartedEventHandler -= value; }
		}

		/// <summary>
		///		Event raised when the process is completed.
		/// </summary>
		event EventHandler<LibraryDataManagerEventArgs> ILibraryDataManager.ProcessCompleted
		{
			add { processCompletedEventHandler += value; }
			remove { processCompletedEventHandler -= value; }
		}

		/// <summary>
		///		Event raised when the process is aborted.
		/// </summary>
		event EventHandler<LibraryDataManagerEventArgs> ILibraryDataManager.ProcessAborted
		{
			add { processAbortedEventHandler += value; }
			remove { processAbortedEventHandler -= value; }
		}

		/// <summary>
		///		Loads the library data.
		/// </summary>
		/// <param name="para">
		///		The parameter.
		/// </param>
		void ILibraryDataManager.LoadLibraryData(LibraryDataManagerParameter para)
		{
			// Runs on the caller's thread. Load failures are reported through ProcessAborted
			// rather than thrown.
			LoadLibraryDataFromDataReader(para);
		}

		/// <summary>
		///		Loads the library data in an asynchronous way.
		/// </summary>
		/// <param name="para">
		///		The parameter.
		/// </param>
		void ILibraryDataManager.LoadLibraryDataAsync(LibraryDataManagerParameter para)
		{
			// The load runs on a thread pool thread, and all three events are raised on that
			// thread. Windows Forms handlers must marshal to the UI thread before touching
			// controls.
			ThreadPool.QueueUserWorkItem(LoadLibraryDataFromDataReader, para);
		}

		/// <summary>
		///		Updates the record's file status.
		/// </summary>
		/// <param name="libraryRecordModel">
		///		The library record model to update.
		/// </param>
		void ILibraryDataManager.UpdateLibraryRecordFileStatus(LibraryRecordModel libraryRecordModel)
		{
			// This skips the DoesNeedUpdate check that the load applies, so the deletion result is
			// always looked up for a record that has chapters.
			UpdateFileStatusModels(libraryRecordModel);
		}

		#endregion

		#region Constructors and Destructor

		/// <summary>
		///    Initializes the instance with the parent provider.
		/// </summary>
		/// <param name="parentProvider">
		///		The parent service provider.
		/// </param>
		public LibraryDataModelManager(IServiceProvider parentProvider)
		{
			// Init the services.
			services = new ServiceContainer(parentProvider);

			// Hook to the validator
			{
				// The validator must be available when the manager is constructed. From then on
				// the validator holds both handlers, so validation events for chapters reach this
				// instance for as long as it stays subscribed.
				libraryContentValidator = parentProvider.GetService<HostServiceContext>().DeletionProcessorServiceProvider.Value.GetService<ILibraryContentValidator>();
				libraryContentValidator.Validated += libraryContentValidator_Validated;
				libraryContentValidator.Validating += libraryContentValidator_Validating;
			}
		}

		/// <summary>
		/// Finalizes an instance of the <see cref="LibraryDataModelManager"/> class.
		/// </summary>
		~LibraryDataModelManager()
		{
			Dispose(false);
		}

		#endregion

		#region Private methods

		/// <summary>
		///		Raise the process started event.
		/// </summary>
		/// <param name="e">
		///		The event argument.
		/// </param>
		private void OnProcessStarted(LibraryDataManagerEventArgs e)
		{
			(processStartedEventHandler ?? delegate { })(this, e);
		}

		/// <summary>
		///		Raise the process completed event.
		/// </summary>
		/// <param name="e">
		///		The event argument.
		/// </param>
		private void OnProcessCompleted(LibraryDataManagerEventArgs e)
		{
			(processCompletedEventHandler ?? delegate { })(this, e);
		}

		/// <summary>
		///		Raise the process aborted event.
		/// </summary>
		/// <param name="e">
		///		The event argument.
		/// </param>
		private void OnProcessAborted(LibraryDataManagerEventArgs e)
		{
			(processAbortedEventHandler ?? delegate { })(this, e);
		}

		/// <summary>
		///		Gets the valid state of a given status.
		/// </summary>
		/// <param name="status">
		///		The status to verify.
		/// </param>
		/// <returns>
		///		The valid state of the status.
		///		<value>true</value> if valid, 
		///		<c>false</c> if not valid,
		///		<c>null</c> otherwise.
		///	</returns>
		private bool? IsStatusValid(ProcessStatus status)
		{
			// The result is three-valued. Statuses other than the four checked below yield null,
			// meaning neither valid nor invalid.
			bool? statusValid = null;

			if (status == ProcessStatus.ContentIsRemoved)
			{
				statusValid = true;
			}
			else if (status == ProcessStatus.FilesRemovalFailed || status == ProcessStatus.UnknownError ||
			    status == ProcessStatus.OperationCanceled)
			{
				statusValid = false;
			}

			return statusValid;
		}

		/// <summary>
		///		Creates a single library catgory model.
		/// </summary>
		/// <param name="libraryCategoryData">
		///		The library category data.
		/// </param>
		/// <returns>
		///		The created library category model.
		/// </returns>
		private LibraryCategoryModel CreateSingleLibraryCategoryModel(LibraryCategoryData libraryCategoryData)
		{
			IModelController libraryCategoryModelController = this.GetService<LibraryCategoryModelController>();
			var libraryCategoryModel = (libraryCategoryModelController.CreateModel(new LibraryCategoryModelController.Parameter
			                                                                       {
			                                                                       	Id = libraryCategoryData.Id,
			                                                                       	ParentId = libraryCategoryData.ParentId,
			                                                                       	Title = libraryCategoryData.Title
			                                                                       })) as LibraryCategoryModel;

			return libraryCategoryModel;
		}

		/// <summary>
		///		Creates a library record model.
		/// </summary>
		/// <param name="libraryRecordData">
		///		The library record data.
		/// </param>
		/// <param name="libraryCategoryModel">
		///		The library category model.
		/// </param>
		/// <returns>
		///		The created library record model.
		/// </returns>
		private LibraryRecordModel CreateLibraryRecordModel(LibraryRecordData libraryRecordData,
		                                                    LibraryCategoryModel libraryCategoryModel)
		{
			IModelController libraryRecordModelController = this.GetService<LibraryRecordModelController>();
			var parentId = libraryCategoryModel.Id;

			// Records always start unselected.
			var selected = false;
			var id = libraryRecordData.Id;
			// The record model's ParentId comes from the record data, not from the category model
			// passed in.
			var reconParentId = libraryRecordData.ParentId;
			var title = libraryRecordData.Title;
			var trackingCode = libraryRecordData.TrackingCode;
			var libraryRecordModel =
				(libraryRecordModelController.CreateModel(
				new LibraryRecordModelController.Parameter
				{
					ParentId = reconParentId,
					Id = id,
					Selected = selected,
					Title = title,
					TrackingCode = trackingCode
				})) as LibraryRecordModel;

			return libraryRecordModel;
		}

		/// <summary>
		///		Creates a library chapter model.
		/// </summary>
		/// <param name="libraryChapterData">
		///		The library chapter data.
		/// </param>
		/// <param name="libraryRecordModel">
		///		The library record data.
		/// </param>
		/// <returns>
		///		The created library chapter model.
		/// </returns>
		private LibraryChapterModel CreateChapterModel(LibraryChapterData libraryChapterData, LibraryRecordModel libraryRecordModel)
		{
			IModelController libraryChapterModelController = this.GetService<LibraryChapterModelController>();
			var id = libraryChapterData.Id;
			// A chapter's ParentId comes from the record model it is being attached to.
			var parentId = libraryRecordModel.Id;
			var title = libraryChapterData.Title;
			var extension = libraryChapterData.FileExtension;
			var approximateSize = libraryChapterData.ApproximateSize;
			var libraryFileStatus = libraryChapterData.FileStatus;
			var libraryChapterModel =
				(libraryChapterModelController.CreateModel(
				new LibraryChapterModelController.Parameter
				{
					Id = id,
					ParentId = parentId,
					LibraryFileStatus = libraryFileStatus,
					Title = title,
					Extension = extension,
					ApproximateSize = approximateSize
				})) as LibraryChapterModel;

			return libraryChapterModel;
		}

		/// <summary>
		///		Creates a library status model from the given result.
		/// </summary>
		/// <param name="libraryFileStatusResult">
		///		The library file status result.
		/// </param>
		/// <param name="libraryChapterData">
		///		The library chapter data.
		/// </param>
		/// <returns>
		///		The created file status model.
		/// </returns>
		private LibraryChapterFileStatusModel CreateChapterFileStatusModel(LibraryContentDeletionFileStatusResult libraryFileStatusResult, LibraryChapterData libraryChapterData)
		{
			IModelController libraryChapterFileStatusModelController = this.GetService<LibraryChapterFileStatusModelController>();
			var chapterId = libraryChapterData.Id;
			var message = libraryFileStatusResult.Message;
			var expectingFileStatus = libraryFileStatusResult.ExpectingFileStatus;
			var status = libraryFileStatusResult.Status;
			var statusValid = IsStatusValid(status);
			var chapterFileStatusModel =
				(libraryChapterFileStatusModelController.CreateModel(
				new LibraryChapterFileStatusModelController.Parameter
				{
					ChapterId = chapterId,
					LibraryFileStatus = expectingFileStatus,
					Message = message,
					StatusValid = statusValid
				})) as LibraryChapterFileStatusModel;

			return chapterFileStatusModel;
		}

		/// <summary>
		///		Verifies whether file statuses of the given record model need to be updated or not.
		/// </summary>
		/// <param name="libraryRecordModel">
		///		The library record model to verify.
		/// </param>
		/// <returns>
		///		<c>true</c> if needs to the updated, otherwise <c>false</c>.
		/// </returns>
		private bool DoesNeedUpdate(LibraryRecordModel libraryRecordModel)
		{
			// A record with no chapters never needs an update.
			var chaptersCount = libraryRecordModel.LibraryChapterModels.Count;
			if (chaptersCount <= 0)
			{
				return false;
			}

			// If every chapter has the RealFile bit set, there is nothing to update.
			var statusDeletedCount = libraryRecordModel.LibraryChapterModels.Where(lcm => ((lcm.LibraryFileStatus & LibraryFileStatus.RealFile) == LibraryFileStatus.RealFile)).Count();
			if (chaptersCount == statusDeletedCount)
			{
				return false;
			}

			// One chapter carrying neither RealFile nor Removed is enough. For example, chapters
			// flagged RealFile, Removed and none give true, because of the third chapter. Chapters
			// flagged RealFile and Removed give false.
			if (libraryRecordModel.LibraryChapterModels.Where(lcm => ((lcm.LibraryFileStatus & LibraryFileStatus.RealFile) == 0)).Where(lcm => ((lcm.LibraryFileStatus & LibraryFileStatus.Removed) == 0)).Count() > 0)
			{
				return true;
			}

			return false;
		}

		/// <summary>
		///		Updates (recursively) the library category models of the given library category model.
		/// </summary>
		/// <param name="libraryCategoryModel">
		///		The library category model.
		/// </param>
		private void UpdateCategoryModels(LibraryCategoryModel libraryCategoryModel)
		{
			var libraryDataReader = this.GetService<ILibraryDataReader>();
			var parentId = libraryCategoryModel.Id;
			var childCategories = libraryDataReader.GetChildCategories(parentId);
			var childCategoryIDs = childCategories.Select(c => c.Id).ToArray();
			// Select is lazy, so each child model is created only as the loop reaches it. Each
			// child's whole subtree is built before the next child model is created.
			var childLibraryCategoryModels = childCategories.Select(CreateSingleLibraryCategoryModel);

			foreach (var childLibraryCategoryModel in childLibraryCategoryModels)
			{
				// The child is attached to its parent before its subtree is filled in.
				libraryCategoryModel.LibraryCategoryModels.Add(childLibraryCategoryModel);

				UpdateCategoryRecordModels(childLibraryCategoryModel);
			}
		}

		/// <summary>
		///		Updates the file status for the given library record model.
		/// </summary>
		/// <param name="libraryRecordModel">
		///		The library record model.
		/// </param>
		private void UpdateFileStatusModels(LibraryRecordModel libraryRecordModel)
		{
			// This needs chapter models to be present already, so callers must load chapters
			// first. A record without chapters is left untouched.
			if (libraryRecordModel.LibraryChapterModels == null || libraryRecordModel.LibraryChapterModels.Count <= 0)
			{
				return;
			}

			var id = libraryRecordModel.Id;
			var deletionResult = this.GetService<ILibraryContentDeleter>().GetDeletionResult(id);

			// A missing result, or a result with no chapters, leaves every flag on the record as
			// it was loaded.
			if (deletionResult == null || deletionResult.Chapters == null || deletionResult.Chapters.Length == 0)
			{
				return;
			}

			IModelController chapterFileStatusmodelController = this.GetService<LibraryChapterFileStatusModelController>();

			foreach (var chapterResult in deletionResult.Chapters)
			{
				// Results for chapter ids that are not in the record are skipped. If ids repeat,
				// only the first matching chapter is updated.
				var chapterModel = libraryRecordModel.LibraryChapterModels.FirstOrDefault(c => c.Id == chapterResult.Id);
				if (chapterModel != null)
				{
					var chapterId = chapterModel.Id;

					// The stored status is replaced first and the Removed bit is added after it.
					// Doing these in the other order would drop the Removed bit.
					chapterModel.LibraryFileStatus = chapterResult.FileStatus;
					if (chapterResult.Status == ProcessStatus.ContentIsRemoved)
					{
						chapterModel.LibraryFileStatus |= LibraryFileStatus.Removed;
					}
					var removalError = chapterResult.Message;
					chapterModel.RemovalError = removalError;
					// Cancellation counts as a failed removal here. UnknownError does not set
					// RemovalFailed, even though IsStatusValid maps it to false.
					var removalFailed = (chapterResult.Status == ProcessStatus.FilesRemovalFailed ||
					                     chapterResult.Status == ProcessStatus.OperationCanceled);
					chapterModel.RemovalFailed = removalFailed;

					// Per-file detail is only collected for chapters whose removal failed or was
					// cancelled.
					if (removalFailed)
					{
						if (chapterResult.FileStatusResults != null &&
							chapterResult.FileStatusResults.Length > 0)
						{
							foreach (var fileStatusDeletionResult in chapterResult.FileStatusResults)
							{
								var statusValid = IsStatusValid(fileStatusDeletionResult.Status);
								var chapterFileStatusModel = (chapterFileStatusmodelController.CreateModel(new LibraryChapterFileStatusModelController.Parameter
								                                                                           {
								                                                                           	ChapterId = chapterId,
								                                                                           	LibraryFileStatus = fileStatusDeletionResult.ExpectingFileStatus,
								                                                                           	Message = fileStatusDeletionResult.Message,
								                                                                           	StatusValid = statusValid
								                                                                           })) as LibraryChapterFileStatusModel;
								// A file status model is added only if the list does not already
								// contain it, so running the update again does not add the same
								// entry twice.
								if (!chapterModel.LibraryChapterFileStatusModels.Contains(chapterFileStatusModel))
								{
									chapterModel.LibraryChapterFileStatusModels.Add(chapterFileStatusModel);
								}
							}
						}
					}
				}
			}

			// Record-level flags follow the overall status of the result, not the statuses of the
			// individual chapters.
			if (deletionResult.Status == ProcessStatus.FilesRemovalFailed ||
			    deletionResult.Status == ProcessStatus.OperationCanceled)
			{
				libraryRecordModel.RemovalFailed = true;

				// An existing message is never overwritten. A message from the deletion result
				// takes precedence over the generic cancellation text below.
				if (string.IsNullOrEmpty(libraryRecordModel.RemovalFailedMessage) && !string.IsNullOrEmpty(deletionResult.Message))
				{
					libraryRecordModel.RemovalFailedMessage = deletionResult.Message;
				}

				// A cancellation with no message of its own still shows a text.
				if (string.IsNullOrEmpty(libraryRecordModel.RemovalFailedMessage) && deletionResult.Status == ProcessStatus.OperationCanceled)
				{
					libraryRecordModel.RemovalFailedMessage = Resources.TextStrings.OperationCanceledText;
				}
			}
			else if (deletionResult.Status == ProcessStatus.ContentIsRemoved)
			{
				// A successful removal clears any earlier failure flag. Statuses other than these
				// three leave both record flags unchanged.
				libraryRecordModel.RemovalFailed = false;
				libraryRecordModel.Removed = true;
			}
		}

		/// <summary>
		///		Updates the chapter models.
		/// </summary>
		/// <param name="libraryRecordModel">
		///		The library record model.
		/// </param>
		private void UpdateChapterModels(LibraryRecordModel libraryRecordModel)
		{
			var libraryDataReader = this.GetService<ILibraryDataReader>();
			var parentId = libraryRecordModel.Id;
			var childChapters = libraryDataReader.GetChildChapters(parentId);
			foreach (var childChapter in childChapters)
			{
				var libraryChapterModel = CreateChapterModel(childChapter, libraryRecordModel);
				libraryRecordModel.LibraryChapterModels.Add(libraryChapterModel);
			}

			// During a load, deletion results are fetched only for records that have at least one
			// chapter carrying neither RealFile nor Removed.
			if (DoesNeedUpdate(libraryRecordModel))
			{
				UpdateFileStatusModels(libraryRecordModel);
			}
		}

		/// <summary>
		/// Updates the library record models of the given library category model.
		/// </summary>
		/// <param name="libraryCategoryModel">
		/// The library category model.
		/// </param>
		private void UpdateRecordModels(LibraryCategoryModel libraryCategoryModel)
		{
			var libraryDataReader = this.GetService<ILibraryDataReader>();
			var parentId = libraryCategoryModel.Id;
			var childRecords = libraryDataReader.GetChildRecords(parentId);
			var childRecordIDs = childRecords.Select(r => r.Id).ToArray();

			foreach (var childRecord in childRecords)
			{
				var libraryRecordModel = CreateLibraryRecordModel(childRecord, libraryCategoryModel);

				// Chapters and their deletion state are filled in before the record is attached to
				// the category, so the record is already complete when it is added.
				UpdateChapterModels(libraryRecordModel);

				libraryCategoryModel.LibraryRecordModels.Add(libraryRecordModel);
			}
		}

		/// <summary>
		///		Updates the category and the record models.
		/// </summary>
		/// <param name="libraryCategoryModel">
		///		The library record model.
		/// </param>
		private void UpdateCategoryRecordModels(LibraryCategoryModel libraryCategoryModel)
		{
			// Child categories are built first, recursively, and the category's own records come
			// after them. The category data must form a tree: a category that is its own ancestor
			// would recurse without end.
			UpdateCategoryModels(libraryCategoryModel);
			UpdateRecordModels(libraryCategoryModel);
		}

		/// <summary>
		///		Loads the library data from data reader.
		/// </summary>
		/// <param name="state">
		///		The state.
		/// </param>
		private void LoadLibraryDataFromDataReader(object state)
		{
			// The state must be a LibraryDataManagerParameter. The cast sits outside the try, so a
			// wrong type throws to the caller, or on the pool thread, instead of raising
			// ProcessAborted. A null state passes the cast and then fails inside the try, which
			// raises ProcessAborted.
			LibraryDataManagerParameter parameter = (LibraryDataManagerParameter)state;
			var eventArgs = new LibraryDataManagerEventArgs
			                {
			                	Parameter = parameter
			                };
			
			try
			{
				// Raising ProcessStarted inside the try means any exception thrown by a handler is
				// caught here. If a ProcessStarted handler throws, ProcessAborted is raised and
				// ProcessCompleted is not. If a ProcessCompleted handler throws, ProcessAborted is
				// raised after ProcessCompleted.
				OnProcessStarted(eventArgs);
				
				// Get the library data reader service

				var libraryDataReader = this.GetService<ILibraryDataReader>();

				// Gets the library category
				var libraryCategoryModel = parameter.RootLibraryCategoryModel;

				// Update library category and record models

				UpdateCategoryRecordModels(libraryCategoryModel);
				
				OnProcessCompleted(eventArgs);
			}
			catch (Exception ex)
			{
				// The same event args instance travels through all three events, so ProcessAborted
				// handlers get the original parameter with the exception added.
				eventArgs.Exception = ex;
				OnProcessAborted(eventArgs);
			}
		}

		/// <summary>
		///		Event handler for ILibraryContentValidator.Validated event.
		/// </summary>
		/// <param name="sender">
		///		The event sender.
		///		<code>ElvaRia.Library.Components.Host.ILibraryContentValidator</code>.
		/// </param>
		/// <param name="e">
		///		The event argument.
		///		<code>ElvaRia.Library.Components.Host.LibraryContentValidatorEventArgs</code>.
		/// </param>
		private void libraryContentValidator_Validated(object sender, LibraryContentValidatorEventArgs e)
		{
			IModelController libraryChapterModelModelController = this.GetService<LibraryChapterModelController>();
			IModelController libraryChapterFileStatusModelController = this.GetService<LibraryChapterFileStatusModelController>();
			
			var chapterId = e.ChapterId;
			var expectingLibraryFileStatus = e.ExpectingLibraryFileStatus;
			var error = e.Error;
			var progress = e.Progress;
			var valid = e.Valid;
			// A null error gives an empty message, which replaces the verifying text set in
			// Validating.
			var message = (error == null ? string.Empty : error.Message);

			// Get the affected library chapter model.
			var libraryChapterModel = libraryChapterModelModelController.GetModel(
				new LibraryChapterModelController.Parameter
				{
					Id = chapterId
				}) as LibraryChapterModel;
			// Validation events for chapters that have no model yet are ignored.
			if (libraryChapterModel == null)
			{
				return;
			}

			// Get the library chapter file status model.
			var foundLibraryChapterFileStatusModel = libraryChapterFileStatusModelController.GetModel(new LibraryChapterFileStatusModelController.Parameter
			                                                                                          {
			                                                                                          	ChapterId = chapterId,
			                                                                                          	LibraryFileStatus = expectingLibraryFileStatus
			                                                                                          }) as LibraryChapterFileStatusModel;
			// A matching entry exists only if Validating already created one for this chapter and
			// expected status. Otherwise the result is dropped, so Validating must come before
			// Validated for each pair.
			if (foundLibraryChapterFileStatusModel == null)
			{
				return;
			}
			
			// Update the library chapter file status model.
			foundLibraryChapterFileStatusModel.Message = message;
			foundLibraryChapterFileStatusModel.StatusValid = valid;
		}

		/// <summary>
		///		Event handler for ILibraryContentValidator.Validating event.
		/// </summary>
		/// <param name="sender">
		///		The event sender.
		///		<code>ElvaRia.Library.Components.Host.ILibraryContentValidator</code>.
		/// </param>
		/// <param name="e">
		///		The event argument.
		///		<code>ElvaRia.Library.Components.Host.LibraryContentValidatorEventArgs</code>.
		/// </param>
		private void libraryContentValidator_Validating(object sender, LibraryContentValidatorEventArgs e)
		{
			IModelController libraryChapterModelModelController = this.GetService<LibraryChapterModelController>();
			IModelController libraryChapterFileStatusModelController = this.GetService<LibraryChapterFileStatusModelController>();

			var chapterId = e.ChapterId;
			var expectingLibraryFileStatus = e.ExpectingLibraryFileStatus;
			var error = e.Error;
			var progress = e.Progress;
			var valid = e.Valid;
			// The entry shows the verifying text until Validated replaces it.
			var verifyingMessage = Resources.TextStrings.LibraryContentValidatorVerifying;

			// Get the affected library chapter model.
			var libraryChapterModel = libraryChapterModelModelController.GetModel(
				new LibraryChapterModelController.Parameter
				{
					Id = chapterId
				}) as LibraryChapterModel;
			if (libraryChapterModel == null)
			{
				return;
			}

			// Get the library chapter file status model.
			var foundLibraryChapterFileStatusModel = libraryChapterFileStatusModelController.CreateModel(new LibraryChapterFileStatusModelController.Parameter
			                                                                                             {
			                                                                                             	ChapterId = chapterId,
			                                                                                             	LibraryFileStatus = expectingLibraryFileStatus,
			                                                                                             	StatusValid = valid,
			                                                                                             	Message = verifyingMessage
			                                                                                             }) as LibraryChapterFileStatusModel;
			// A repeated Validating event for the same chapter and expected status does not add a
			// second entry, provided the same model compares equal.
			if (!libraryChapterModel.LibraryChapterFileStatusModels.Contains(foundLibraryChapterFileStatusModel))
			{
				libraryChapterModel.LibraryChapterFileStatusModels.Add(foundLibraryChapterFileStatusModel);
			}
		}
		#endregion
	}
}
