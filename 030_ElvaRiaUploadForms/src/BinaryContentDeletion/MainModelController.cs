/*
 * Keeps one MainModel per string id and updates these models from process monitor events. Every
 * read or write of the mainModels dictionary happens between AcquireAccess and ReturnAccess on
 * dataAccessToken, including the snapshot taken when a state change arrives. On a state change,
 * the library process status is mapped to the form's status and the chapter id and message are
 * copied into each model. For idle or terminal statuses, a message is also shown or cleared
 * through IDisplayer. The displayer and the category controller come from a ServiceContainer
 * chained to the parent provider.
 */
using System;
using System.ComponentModel.Design;
using System.Collections.Generic;
using System.Threading;
using System.Windows;
using System.Windows.Threading;

using ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms.Models;

using LibraryComponents = ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
	internal class MainModelController : IDisposable, IServiceProvider, IModelController
	{
		private Boolean disposed = false;
		private ServiceContainer services;
		
		private Int32 dataAccessToken;
		private Dictionary<String, MainModel> mainModels;

		#region IModelController Members

		ModelBase IModelController.CreateModel(Object parameter)
		{
			// Only a non-empty string is accepted as a model id. Any other parameter, including
			// null, throws ArgumentException, and the same check guards GetModel and RemoveModel.
			String modelId = parameter as String;

			if(String.IsNullOrEmpty(modelId))
			{
				throw new ArgumentException("parameter must be of type string as modelId.");
			}

			ThreadSafeAccessor.AcquireAccess(ref this.dataAccessToken);

			try
			{
				// The get-or-create runs under a single token hold. Two callers with the same id
				// therefore get the same instance, and Dictionary.Add in SetModel never sees a
				// duplicate key.
				MainModel result = this.GetModel(modelId);

				if(result == null)
				{
					result = this.CreateModel(modelId);
					this.SetModel(modelId, result);
				}

				return result;
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess(ref this.dataAccessToken);
			}
		}

		ModelBase IModelController.GetModel(Object parameter)
		{
			String modelId = parameter as String;

			if(String.IsNullOrEmpty(modelId))
			{
				throw new ArgumentException("parameter must be of type string as modelId.");
			}

			ThreadSafeAccessor.AcquireAccess(ref this.dataAccessToken);

			try
			{
				// Returns null for an id that has no model; it does not create one.
				return this.GetModel(modelId);
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess(ref this.dataAccessToken);
			}
		}

		void IModelController.RemoveModel(Object parameter)
		{
			String modelId = parameter as String;

			if(String.IsNullOrEmpty(modelId))
			{
				throw new ArgumentException("parameter must be of type string as modelId.");
			}

			ThreadSafeAccessor.AcquireAccess(ref this.dataAccessToken);

			try
			{
				// Removing an unknown id does nothing.
				this.RemoveModel(modelId);
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess(ref this.dataAccessToken);
			}
		}

		#endregion

		#region Public Methods

		public MainModelController(IServiceProvider parentProvider)
		{
			this.services = new ServiceContainer(parentProvider);

			this.dataAccessToken = 0;
			this.mainModels = new Dictionary<String,MainModel>();
		}

		~MainModelController()
		{
			this.Dispose(false);
		}

		#endregion

		#region Public Methods - Event Registration

		public void RegisterProcessMonitor(IProcessMonitor processMonitor)
		{
			processMonitor.ProcessStateChanged += this.processMonitor_ProcessStateChanged;
		}

		private void processMonitor_ProcessStateChanged(Object sender, ProcessMonitorEventArgs e)
		{
			List<MainModel> mainModelsSnapshot;

			ThreadSafeAccessor.AcquireAccess(ref this.dataAccessToken);

			try
			{
				// The values are copied under the token, and the models are updated only after the
				// token is returned. The update path, which can sleep, therefore never holds the
				// dictionary.
				mainModelsSnapshot = new List<MainModel>(this.mainModels.Values);
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess(ref this.dataAccessToken);
			}

			foreach(MainModel mainModel in mainModelsSnapshot)
			{
				this.UpdateMainModel(e.State, mainModel);
			}
		}

		#endregion

		#region Event Updates

		private void UpdateModelsWhenFinished(LibraryComponents.LibraryContentDeletionState contentDeletionState, MainModel mainModel)
		{
			// LastStateId remembers the last state whose message was shown. Example: with
			// LastStateId 5, a state with Id 7 shows its message and stores 7. A later event still
			// carrying Id 7 waits 3 seconds and then clears the message.
			Int64 lastStateId = mainModel.LastStateId;
			Int64 currentStateId = contentDeletionState.Id;

			if(lastStateId != currentStateId)
			{
				this.GetService<IDisplayer>().Message = contentDeletionState.Message;

				mainModel.LastStateId = currentStateId;
			}
			else
			{
				// This blocks the thread that raised the state change for 3000 ms before the
				// message is cleared.
				Thread.Sleep(3000);
				this.GetService<IDisplayer>().Message = null;
			}
		}

		private void UpdateMainModel(LibraryComponents.LibraryContentDeletionState contentDeletionState, MainModel mainModel)
		{
			Boolean doWhenFinished = false;

			// Idle and Ready both map to Wait, but only Idle, Finished, Error and Cancelled lead
			// to the displayer message handling. Unknown and unlisted values leave ProcessStatus
			// unchanged.
			switch(contentDeletionState.ProcessStatus)
			{
				case LibraryComponents.ProcessStatus.Idle:
					mainModel.ProcessStatus = ElvaRia.Upload.Forms.Models.ProcessStatus.Wait;
					doWhenFinished = true;
					break;
				
				case LibraryComponents.ProcessStatus.Ready:
					mainModel.ProcessStatus = ElvaRia.Upload.Forms.Models.ProcessStatus.Wait;
					break;

				case LibraryComponents.ProcessStatus.Running:
					mainModel.ProcessStatus = ElvaRia.Upload.Forms.Models.ProcessStatus.Running;
					break;

				case LibraryComponents.ProcessStatus.Finished:
					mainModel.ProcessStatus = ElvaRia.Upload.Forms.Models.ProcessStatus.Completed;
					doWhenFinished = true;
					break;

				case LibraryComponents.ProcessStatus.Error:
					mainModel.ProcessStatus = ElvaRia.Upload.Forms.Models.ProcessStatus.Aborted;
					doWhenFinished = true;
					break;
				
				case LibraryComponents.ProcessStatus.Cancelled:
					mainModel.ProcessStatus = ElvaRia.Upload.Forms.Models.ProcessStatus.Cancelled;
					doWhenFinished = true;
					break;
				
				case LibraryComponents.ProcessStatus.Unknown:
				default:
					// do nothing.
					break;
			}

			// The chapter id and message are copied for every status, including Unknown.
			mainModel.CurrentChapterId = contentDeletionState.CurrentChapterId;
			mainModel.ProcessMessage = contentDeletionState.Message;

			if(doWhenFinished == true)
			{
				this.UpdateModelsWhenFinished(contentDeletionState, mainModel);
			}
		}

		#endregion

		#region Private Methods - Model Handling

		/// <summary>
		/// Builds a new MainModel whose root category model is created by the
		/// CategoryModelController service for Constants.ROOT_CATEGORY_ID.
		/// </summary>
		private MainModel CreateModel(String modelId)
		{
			MainModel resultModel = new MainModel();

			// create the RootCategoryModel
			CategoryModel rootCategoryModel = (this.GetService<CategoryModelController>() as IModelController).CreateModel(new CategoryModelController.ModelParameter { Id = Constants.ROOT_CATEGORY_ID }) as CategoryModel;

			// assign it back
			resultModel.RootCategoryModel = rootCategoryModel;

			return resultModel;
		}

		private void SetModel(String modelId, MainModel mainModel)
		{
			this.mainModels.Add(modelId, mainModel);
		}

		private MainModel GetModel(String modelId)
		{
			Dictionary<String, MainModel> mainModels = this.mainModels;

			if(mainModels.ContainsKey(modelId) == false)
			{
				return null;
			}

			return mainModels[modelId];
		}

		private void RemoveModel(String modelId)
		{
			Dictionary<String, MainModel> mainModels = this.mainModels;

			if(mainModels.ContainsKey(modelId) == false)
			{
				return;
			}

			mainModels.Remove(modelId);
		}
		#endregion		
		
		#region IDisposable Methods
		
		public void Dispose()
		{
	        this.Dispose(true);
        	GC.SuppressFinalize(this);
		}
		
		protected virtual void Dispose(Boolean disposing)
		{
			// The disposed flag turns repeat calls into no-ops. Errors from disposing the
			// container are swallowed, so neither Dispose nor the finalizer throws from here.
			if(this.disposed == false)
			{
				try
				{
					this.services.Dispose();
				}
				catch
				{}

				this.disposed = true;
			}
		}

		#endregion

		#region IServiceProvider Members

		Object IServiceProvider.GetService(Type serviceType)
		{
			if(this.services != null)
			{
				return this.services.GetService(serviceType);
			}

			return null;
		}

		#endregion
	}
}
