/*
 * Keeps at most one FileStatusModel per pair of chapter id and expected LibraryFileStatus, in a
 * two-level dictionary. CreateModel works as an upsert: it builds and stores a new model when the
 * pair is unknown, or otherwise merges the parameter into the existing one. GetModel and
 * RemoveModel look up the same pair. Every IModelController entry point validates that its
 * parameter is a ModelParameter and runs the dictionary work while holding the shared access
 * token.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using ElvaRia.Library.Components;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
	internal class FileStatusModelController : IDisposable, IServiceProvider, IModelController
	{
		/// <summary>
		/// This parameter both identifies a model, through ChapterId and ExpectingStatus, and
		/// supplies its values. A null ErrorMessage or Status means "keep what is there" on update.
		/// </summary>
		public class ModelParameter
		{
			public int ChapterId { get; set; }
			public string ErrorMessage { get; set; }
			public LibraryFileStatus ExpectingStatus { get; set; }
			public ProcessStatus? Status { get; set; }
		}

		private bool disposed;
		private ServiceContainer services;
		private int dataAccessToken;

		/// <summary>
		/// The outer key is the chapter id and the inner key is the expected status. An inner
		/// dictionary is created on first use and is never removed.
		/// </summary>
		private Dictionary<int, Dictionary<LibraryFileStatus, FileStatusModel>> fileStatusModels;

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// The disposing flag is ignored, and an exception from the container is discarded. After
		/// the first call the flag makes later calls do nothing.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (!disposed)
			{
				try
				{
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

		/// <summary>
		/// Returns the same instance for the same key pair. A second call with new values updates
		/// that instance in place rather than replacing it.
		/// </summary>
		ModelBase IModelController.CreateModel(object parameter)
		{
			var modelParameter = parameter as ModelParameter;
			if (modelParameter == null)
			{
				throw new ArgumentException("parameter must be of type ModelParameter.");
			}

			// The token is taken before the lookup and the store, so the check-then-add sequence
			// runs as one unit under ThreadSafeAccessor.
			ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);

			try
			{
				var fileStatusModel = GetModel(modelParameter);
				if (fileStatusModel == null)
				{
					fileStatusModel = CreateModel(modelParameter);
					SetModel(modelParameter, fileStatusModel);
				}
				else
				{
					UpdateModel(modelParameter, fileStatusModel);
				}

				return fileStatusModel;
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
			}
		}

		ModelBase IModelController.GetModel(object parameter)
		{
			var modelParameter = parameter as ModelParameter;
			if (modelParameter == null)
			{
				throw new ArgumentException("parameter must be of type ModelParameter.");
			}

			ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);

			try
			{
				return GetModel(modelParameter);
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
			}
		}

		void IModelController.RemoveModel(object parameter)
		{
			var modelParameter = parameter as ModelParameter;
			if (modelParameter == null)
			{
				throw new ArgumentException("parameter must be of type ModelParameter.");
			}

			ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);

			try
			{
				RemoveModel(modelParameter);
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
			}
		}

		public FileStatusModelController(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);
			dataAccessToken = 0;
			fileStatusModels = new Dictionary<int, Dictionary<LibraryFileStatus, FileStatusModel>>();
		}

		~FileStatusModelController()
		{
			Dispose(false);
		}

		/// <summary>
		/// A null Status defaults to ProcessStatus.Idle. ErrorMessage is copied as given, including
		/// null.
		/// </summary>
		private FileStatusModel CreateModel(ModelParameter para)
		{
			var chapterId = para.ChapterId;
			var errorMessage = para.ErrorMessage;
			var expectingStatus = para.ExpectingStatus;
			var status = para.Status.HasValue ? para.Status.Value : ProcessStatus.Idle;

			var fileStatusModel = new FileStatusModel
			{
				ChapterId = chapterId,
				ErrorMessage = errorMessage,
				ExpectingStatus = expectingStatus,
				Status = status
			};
			return fileStatusModel;
		}

		/// <summary>
		/// Returns null when either the chapter id or, under it, the expected status is absent.
		/// </summary>
		private FileStatusModel GetModel(ModelParameter para)
		{
			var allFileStatusModels = fileStatusModels;
			var chapterId = para.ChapterId;
			var expectingStatus = para.ExpectingStatus;

			if (allFileStatusModels.ContainsKey(chapterId))
			{
				var fileStatusModelsForChapterId = allFileStatusModels[chapterId];

				if (fileStatusModelsForChapterId.ContainsKey(expectingStatus))
				{
					return fileStatusModelsForChapterId[expectingStatus];
				}
			}

			return null;
		}

		/// <summary>
		/// This is called only after GetModel returned null for the same pair, so the inner Add
		/// cannot meet a duplicate key.
		/// </summary>
		private void SetModel(ModelParameter para, FileStatusModel fileStatusModel)
		{
			var allFileStatusModels = fileStatusModels;
			var chapterId = para.ChapterId;
			var expectingStatus = para.ExpectingStatus;

			Dictionary<LibraryFileStatus, FileStatusModel> fileStatusModelsForChapterId = null;
			if (allFileStatusModels.ContainsKey(chapterId))
			{
				fileStatusModelsForChapterId = allFileStatusModels[chapterId];
			}
			else
			{
				fileStatusModelsForChapterId = new Dictionary<LibraryFileStatus, FileStatusModel>();
				allFileStatusModels.Add(chapterId, fileStatusModelsForChapterId);
			}

			fileStatusModelsForChapterId.Add(expectingStatus, fileStatusModel);
		}

		/// <summary>
		/// This merges the parameter into the stored model. Starting from a model with Status Idle
		/// and message "a", a parameter with Status null and ErrorMessage "b" leaves Idle and sets
		/// "b". ChapterId and ExpectingStatus are rewritten with the values just used as keys, so
		/// the model stays consistent with its position in the dictionary.
		/// </summary>
		private void UpdateModel(ModelParameter para, FileStatusModel fileStatusModel)
		{
			var chapterId = para.ChapterId;
			var errorMessage = para.ErrorMessage != null ? para.ErrorMessage : fileStatusModel.ErrorMessage;
			var expectingStatus = para.ExpectingStatus;
			var status = para.Status.HasValue ? para.Status.Value : fileStatusModel.Status;

			fileStatusModel.ChapterId = chapterId;
			fileStatusModel.ErrorMessage = errorMessage;
			fileStatusModel.ExpectingStatus = expectingStatus;
			fileStatusModel.Status = status;
		}

		/// <summary>
		/// Removing an unknown pair does nothing. The chapter's inner dictionary stays even when it
		/// becomes empty.
		/// </summary>
		private void RemoveModel(ModelParameter para)
		{
			var allFileStatusModels = fileStatusModels;
			var chapterId = para.ChapterId;
			var expectingStatus = para.ExpectingStatus;

			if (allFileStatusModels.ContainsKey(chapterId))
			{
				var fileStatusModelsForChapterId = allFileStatusModels[chapterId];

				if (fileStatusModelsForChapterId.ContainsKey(expectingStatus))
				{
					fileStatusModelsForChapterId.Remove(expectingStatus);
				}
			}
		}
	}
}
