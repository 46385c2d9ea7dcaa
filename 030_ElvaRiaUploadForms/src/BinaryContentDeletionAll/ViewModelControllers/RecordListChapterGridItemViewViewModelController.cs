/*
 * Caches one grid-item view model per chapter and per record list type, and keeps those items in
 * step with the deletion progress that a deletion processor reports. Items are made lazily through
 * the controller interface. A lookup in the dictionary for that list type is tried first, and a
 * new item is built and registered only on a miss. Registration also stores the chapter by its Id,
 * and the three deletion event handlers use that Id map to find the chapter. Each handler updates
 * the chapter model's removal fields and then every cached item for that chapter, across all list
 * types.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
	using System;
	using System.Collections.Generic;
	using System.ComponentModel.Design;
	using System.Windows;

	using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
	using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Resources;
	using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;

	class RecordListChapterGridItemViewViewModelController : IDisposable, IServiceProvider, IViewModelController
	{
		bool disposed;
		ServiceContainer services;
		/// <summary>
		/// The outer key is the list type, and the constructor fills entries for All, Failed,
		/// Pending and Removed. The inner key is the chapter model instance, so a chapter shown in
		/// two lists gets two separate items.
		/// </summary>
		Dictionary<RecordListTypes, Dictionary<LibraryChapterModel, RecordListChapterGridItemViewViewModel>> viewModels;
		/// <summary>
		/// Chapter models by Id, filled on first registration. An event whose ChapterId is not in
		/// this map is ignored by every handler.
		/// </summary>
		Dictionary<int, LibraryChapterModel> models;

		#region IDisposable

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Only the service container is released, and any exception from its Dispose is swallowed.
		/// The flag turns repeated calls, including the one from the finalizer, into no-ops.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (!disposed)
			{
				try
				{
					services.Dispose();
				}
				catch {}

				disposed = true;
			}
		}

		#endregion

		#region IServiceProvider

		/// <summary>
		/// This is an explicit implementation, so callers must hold an IServiceProvider reference
		/// to use it. It returns null rather than throwing when there is no container.
		/// </summary>
		object IServiceProvider.GetService(Type serviceType)
		{
			if (services != null)
			{
				return services.GetService(serviceType);
			}

			return null;
		}

		#endregion

		#region IViewModelController

		/// <summary>
		/// Get-or-create: a second call with the same list type and chapter instance returns the
		/// first item, so handler updates reach every caller that asked. A parameter of any other
		/// type makes the cast throw InvalidCastException.
		/// </summary>
		ViewModelBase IViewModelController.CreateViewModel(object parameter)
		{
			Parameter para = (Parameter)parameter;

			RecordListChapterGridItemViewViewModel viewModel = GetViewModel(para);

			if (viewModel == null)
			{
				viewModel = CreateViewModel(para);
				RegisterViewModel(para, viewModel);
			}

			return viewModel;
		}

		ViewModelBase IViewModelController.GetViewModel(object parameter)
		{
			Parameter para = (Parameter)parameter;

			return GetViewModel(para);
		}

		/// <summary>
		/// Does nothing, so registered items stay in both dictionaries.
		/// </summary>
		void IViewModelController.RemoveViewModel(object parameter)
		{
		}

		#endregion


		public class Parameter
		{
			public RecordListTypes RecordListType { get; set; }
			public LibraryChapterModel LibraryChapterModel { get; set; }
		}


		public RecordListChapterGridItemViewViewModelController(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);
			viewModels = new Dictionary<RecordListTypes, Dictionary<LibraryChapterModel, RecordListChapterGridItemViewViewModel>>()
				{
					{ RecordListTypes.All, new Dictionary<LibraryChapterModel, RecordListChapterGridItemViewViewModel>() },
					{ RecordListTypes.Failed, new Dictionary<LibraryChapterModel, RecordListChapterGridItemViewViewModel>() },
					{ RecordListTypes.Pending, new Dictionary<LibraryChapterModel, RecordListChapterGridItemViewViewModel>() },
					{ RecordListTypes.Removed, new Dictionary<LibraryChapterModel, RecordListChapterGridItemViewViewModel>() },
				};
			models = new Dictionary<int, LibraryChapterModel>();

			// The processor is resolved once, from the host context found through the container.
			// Its three chapter events drive the handlers below, which mutate the cached items in
			// place instead of rebuilding them.
			var deletionProcessor = services.GetService<ElvaRia.Library.Components.Host.HostServiceContext>().DeletionProcessorServiceProvider.Value.GetService<ElvaRia.Library.Components.Host.IDeletionProcessor>();
			deletionProcessor.RecordChapterDeletionStarted += deletionProcessor_RecordChapterDeletionStarted;
			deletionProcessor.RecordChapterDeletionCompleted += deletionProcessor_RecordChapterDeletionCompleted;
			deletionProcessor.RecordChapterDeletionAborted += deletionProcessor_RecordChapterDeletionAborted;
		}

		~RecordListChapterGridItemViewViewModelController()
		{
			Dispose(false);
		}

		/// <summary>
		/// Builds the initial state only. Later state comes from the deletion handlers.
		/// </summary>
		private RecordListChapterGridItemViewViewModel CreateViewModel(Parameter para)
		{
			var chapter = para.LibraryChapterModel;
			var listType = para.RecordListType;

			// The error text depends on both list type and chapter. Its visibility is Visible only
			// when the text is non-empty.
			var errorMessage = TextUtil.GetErrorMessage(listType, chapter);
			var errorMessageVisibility = String.IsNullOrEmpty(errorMessage) ? Visibility.Collapsed : Visibility.Visible;
			var message = String.Empty;
			// The message is always empty here, so this is always Collapsed until a deletion event
			// sets a message.
			var messageVisible = String.IsNullOrEmpty(message) ? Visibility.Collapsed : Visibility.Visible;
			var progress = 0.0;
			var progressVisibility = Visibility.Collapsed;
			// The nested file-status view model comes from that controller's own get-or-create
			// call, so repeated requests for the same chapter and list type share it.
			var fileStatusGridViewViewModel = (RecordListChapterFileStatusGridViewViewModel)((IViewModelController)services.GetService<RecordListChapterFileStatusGridViewViewModelController>()).CreateViewModel(new RecordListChapterFileStatusGridViewViewModelController.Parameter() { LibraryChapterModel = chapter, RecordListType = listType });
			var areDetailsVisible = services.GetService<IRecordListDisplayer>().AreDetailsVisible(listType, chapter);

			var areDetailsVisibility = areDetailsVisible ? Visibility.Visible : Visibility.Collapsed;
			var title = chapter.Title;

			return new RecordListChapterGridItemViewViewModel()
			{
				ErrorMessage = errorMessage,
				ErrorMessageVisibility = errorMessageVisibility,
				LibraryChapterModel = chapter,
				Message = message,
				MessageVisibility = messageVisible,
				Progress = progress,
				ProgressVisibility = progressVisibility,
				RecordListType = listType,
				RecordListChapterFileStatusGridViewViewModel = fileStatusGridViewViewModel,
				RecordListChapterFileStatusGridViewViewModelVisibility = areDetailsVisibility,
				Title = title,
			};
		}

		private RecordListChapterGridItemViewViewModel GetViewModel(Parameter para)
		{
			var chapter = para.LibraryChapterModel;
			var listType = para.RecordListType;

			// Indexing the outer dictionary cannot miss for the four list types the constructor
			// adds. Any other enum value would throw KeyNotFoundException.
			var collection = viewModels[listType];
			if (collection.ContainsKey(chapter))
			{
				return collection[chapter];
			}

			return null;
		}

		/// <summary>
		/// Dictionary.Add throws if this list type and chapter are already registered, which is why
		/// CreateViewModel looks up first.
		/// </summary>
		private void RegisterViewModel(Parameter para, RecordListChapterGridItemViewViewModel viewModel)
		{
			var chapter = para.LibraryChapterModel;
			var listType = para.RecordListType;
			viewModels[listType].Add(chapter, viewModel);

			var id = chapter.Id;
			// The first instance seen for an Id is kept. A later, different instance with the same
			// Id is cached in viewModels but never found by the handlers, because they look items
			// up with the instance stored here.
			if (!models.ContainsKey(id))
			{
				models.Add(id, chapter);
			}
		}

		/// <summary>
		/// Started: clears the chapter's removal error and failed flag, shows the verifying text,
		/// and resets progress to 0 with the bar hidden.
		/// </summary>
		private void deletionProcessor_RecordChapterDeletionStarted(object sender, ElvaRia.Library.Components.Host.DeletionProcessEventArgs e)
		{
			if (!models.ContainsKey(e.ChapterId))
			{
				return;
			}

			var displayer = services.GetService<IRecordListDisplayer>();
			var model = models[e.ChapterId];
			model.RemovalError = String.Empty;
			model.RemovalFailed = false;

			// All list types are scanned because the same chapter can have an item in several
			// lists.
			foreach (var pair in viewModels)
			{
				var listType = pair.Key;
				var collection = pair.Value;
				if (collection.ContainsKey(model))
				{
					var viewModel = collection[model];
					viewModel.ErrorMessage = String.Empty;
					viewModel.ErrorMessageVisibility = Visibility.Collapsed;
					viewModel.Message = TextStrings.LibraryContentValidatorVerifying;
					viewModel.MessageVisibility = Visibility.Visible;
					viewModel.ProgressVisibility = Visibility.Collapsed;
					viewModel.Progress = 0;
					// This is evaluated after the model's removal fields are updated, so the
					// displayer sees the new values.
					var areDetailsVisibility = displayer.AreDetailsVisible(listType, model) ? Visibility.Visible : Visibility.Collapsed;
					viewModel.RecordListChapterFileStatusGridViewViewModelVisibility = areDetailsVisibility;
				}
			}
		}

		/// <summary>
		/// Completed: the same steps as Started, except it shows the completed text and sets
		/// progress to 100, with the bar still hidden.
		/// </summary>
		private void deletionProcessor_RecordChapterDeletionCompleted(object sender, ElvaRia.Library.Components.Host.DeletionProcessEventArgs e)
		{
			if (!models.ContainsKey(e.ChapterId))
			{
				return;
			}

			var displayer = services.GetService<IRecordListDisplayer>();
			var model = models[e.ChapterId];
			model.RemovalError = String.Empty;
			model.RemovalFailed = false;

			foreach (var pair in viewModels)
			{
				var listType = pair.Key;
				var collection = pair.Value;
				if (collection.ContainsKey(model))
				{
					var viewModel = collection[model];
					viewModel.ErrorMessage = String.Empty;
					viewModel.ErrorMessageVisibility = Visibility.Collapsed;
					viewModel.Message = TextStrings.LibraryContentValidatorCompleted;
					viewModel.MessageVisibility = Visibility.Visible;
					viewModel.ProgressVisibility = Visibility.Collapsed;
					viewModel.Progress = 100;
					var areDetailsVisibility = displayer.AreDetailsVisible(listType, model) ? Visibility.Visible : Visibility.Collapsed;
					viewModel.RecordListChapterFileStatusGridViewViewModelVisibility = areDetailsVisibility;
				}
			}
		}

		/// <summary>
		/// Aborted: stores the exception message, or an empty string when Error is null, and sets
		/// RemovalFailed to true. The error area is made visible even when the message is empty.
		/// </summary>
		private void deletionProcessor_RecordChapterDeletionAborted(object sender, ElvaRia.Library.Components.Host.DeletionProcessEventArgs e)
		{
			if (!models.ContainsKey(e.ChapterId))
			{
				return;
			}

			var displayer = services.GetService<IRecordListDisplayer>();
			var errorMessage = e.Error == null ? String.Empty : e.Error.Message;
			var model = models[e.ChapterId];
			model.RemovalError = errorMessage;
			model.RemovalFailed = true;

			foreach (var pair in viewModels)
			{
				var listType = pair.Key;
				var collection = pair.Value;
				if (collection.ContainsKey(model))
				{
					var viewModel = collection[model];
					viewModel.ErrorMessage = errorMessage;
					viewModel.ErrorMessageVisibility = Visibility.Visible;
					viewModel.Message = String.Empty;
					viewModel.MessageVisibility = Visibility.Collapsed;
					// Progress is not reset here, so it keeps whatever value the last Started or
					// Completed event set.
					viewModel.ProgressVisibility = Visibility.Collapsed;
					var areDetailsVisibility = displayer.AreDetailsVisible(listType, model) ? Visibility.Visible : Visibility.Collapsed;
					viewModel.RecordListChapterFileStatusGridViewViewModelVisibility = areDetailsVisibility;
				}
			}
		}
	}
}
