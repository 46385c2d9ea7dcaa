/*
 * Caches one chapter grid view model per record and per list type, and fills each grid with item
 * view models obtained from the chapter item controller. A lookup runs first, so repeated requests
 * return the same instance. When a record is registered for the first time and is neither
 * auto-removed nor removed, the controller subscribes to the record's chapter collection. Chapters
 * added later become items and are appended, through DispatchWpf, to every cached grid for that
 * record. Other kinds of collection change are ignored.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
	using System;
	using System.Collections;
	using System.Collections.Generic;
	using System.Collections.Specialized;
	using System.ComponentModel.Design;
	using System.Linq;
	using System.Windows;

	using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
	using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Resources;
	using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;

	class RecordListChapterGridViewViewModelController : IDisposable, IServiceProvider, IViewModelController
	{
		bool disposed;
		ServiceContainer services;
		/// <summary>
		/// The four inner dictionaries are created in the constructor, keyed by record model
		/// instance.
		/// </summary>
		Dictionary<RecordListTypes, Dictionary<LibraryRecordModel, RecordListChapterGridViewViewModel>> viewModels;
		/// <summary>
		/// Records by Id, used to map an added chapter's ParentId back to its record.
		/// </summary>
		Dictionary<int, LibraryRecordModel> models;

		#region IDisposable

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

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
		/// Get-or-create. A non-Parameter argument makes the cast throw InvalidCastException.
		/// </summary>
		ViewModelBase IViewModelController.CreateViewModel(object parameter)
		{
			Parameter para = (Parameter)parameter;

			RecordListChapterGridViewViewModel viewModel = GetViewModel(para);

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
		/// Does nothing, so grids and the collection subscription stay in place.
		/// </summary>
		void IViewModelController.RemoveViewModel(object parameter)
		{
		}

		#endregion


		public class Parameter
		{
			public RecordListTypes RecordListType { get; set; }
			public LibraryRecordModel LibraryRecordModel { get; set; }
		}


		public RecordListChapterGridViewViewModelController(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);
			viewModels = new Dictionary<RecordListTypes, Dictionary<LibraryRecordModel, RecordListChapterGridViewViewModel>>()
				{
					{ RecordListTypes.All, new Dictionary<LibraryRecordModel, RecordListChapterGridViewViewModel>() },
					{ RecordListTypes.Failed, new Dictionary<LibraryRecordModel, RecordListChapterGridViewViewModel>() },
					{ RecordListTypes.Pending, new Dictionary<LibraryRecordModel, RecordListChapterGridViewViewModel>() },
					{ RecordListTypes.Removed, new Dictionary<LibraryRecordModel, RecordListChapterGridViewViewModel>() },
				};
			models = new Dictionary<int, LibraryRecordModel>();
		}

		~RecordListChapterGridViewViewModelController()
		{
			Dispose(false);
		}

		/// <summary>
		/// Items come from the shared item controller, so deletion updates made there appear in
		/// these grids without further work.
		/// </summary>
		private RecordListChapterGridViewViewModel CreateViewModel(Parameter para)
		{
			var record = para.LibraryRecordModel;
			var listType = para.RecordListType;

			var titleColumnHeader = TextStrings.TitleColumnHeader;
			var statusColumnHeader = TextStrings.StatusColumnHeader;
			var chapterListViewModel = new RecordListChapterGridViewViewModel()
				{
					LibraryRecordModel = record,
					RecordListType = listType,
					StatusColumnHeader = statusColumnHeader,
					TitleColumnHeader = titleColumnHeader,
				};

			// ToList copies the chapters, so chapters added to the collection during this loop do
			// not disturb the enumeration.
			var chapters = record.LibraryChapterModels.ToList<LibraryChapterModel>();
			var controller = services.GetService<RecordListChapterGridItemViewViewModelController>();
			foreach (var chapter in chapters)
			{
				var itemViewModel = (RecordListChapterGridItemViewViewModel)((IViewModelController)controller).CreateViewModel(new RecordListChapterGridItemViewViewModelController.Parameter() { LibraryChapterModel = chapter, RecordListType = listType });
				chapterListViewModel.RecordListChapterGridItemViewViewModels.Add(itemViewModel);
			}

			return chapterListViewModel;
		}

		private RecordListChapterGridViewViewModel GetViewModel(Parameter para)
		{
			var record = para.LibraryRecordModel;
			var listType = para.RecordListType;

			var collection = viewModels[listType];
			if (collection.ContainsKey(record))
			{
				return collection[record];
			}

			return null;
		}

		private void RegisterViewModel(Parameter para, RecordListChapterGridViewViewModel viewModel)
		{
			var record = para.LibraryRecordModel;
			var listType = para.RecordListType;
			// Add throws on a duplicate record for the same list type. CreateViewModel prevents
			// this by looking up first.
			viewModels[listType].Add(record, viewModel);

			var id = record.Id;
			// Subscribing only on the first registration of an Id keeps the handler from being
			// attached once per list type.
			if (!models.ContainsKey(id))
			{
				models.Add(id, record);
				if (!record.AutoRemoval && !record.Removed)
				{
					record.LibraryChapterModels.CollectionChanged += LibraryChapterModels_CollectionChanged;
				}
			}
		}

		/// <summary>
		/// For each new chapter, every list type that already has a grid for this record gets an
		/// item. The item controller returns an existing item when it has one, so the Contains
		/// check keeps an item already in the grid from being added twice.
		/// </summary>
		private void AddLibraryChapterModels(LibraryRecordModel model, List<LibraryChapterModel> libraryChapterModels)
		{
			var controller = services.GetService<RecordListChapterGridItemViewViewModelController>();
			foreach (var chapter in libraryChapterModels)
			{
				foreach (var pair in viewModels)
				{
					var listType = pair.Key;
					if (!pair.Value.ContainsKey(model))
					{
						continue;
					}
					var viewModel = pair.Value[model];
					var itemViewModel = (RecordListChapterGridItemViewViewModel)((IViewModelController)controller).CreateViewModel(new RecordListChapterGridItemViewViewModelController.Parameter() { LibraryChapterModel = chapter, RecordListType = listType });
					if (!viewModel.RecordListChapterGridItemViewViewModels.Contains(itemViewModel))
					{
						viewModel.RecordListChapterGridItemViewViewModels.Add(itemViewModel);
					}
				}
			}
		}

		/// <summary>
		/// An empty list returns early. The parent record is found from the first chapter's
		/// ParentId, and every chapter in the batch is treated as belonging to that record.
		/// </summary>
		private void AddLibraryChapterModels(IList items)
		{
			var libraryChapterModels = items.Cast<LibraryChapterModel>().ToList();
			if (libraryChapterModels.Count <= 0)
			{
				return;
			}

			var parentId = libraryChapterModels.First().ParentId;

			var model = models[parentId];
			// The record and the chapter list are captured now, and the grid update runs inside
			// the DispatchWpf callback.
			UiInvokeExtensioncs.DispatchWpf(() => AddLibraryChapterModels(model, libraryChapterModels));
		}

		/// <summary>
		/// Only Add is handled. Removed, replaced, moved or reset chapters leave the grids
		/// unchanged.
		/// </summary>
		private void LibraryChapterModels_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
			switch (e.Action)
			{
				case NotifyCollectionChangedAction.Add:
					AddLibraryChapterModels(e.NewItems);
					break;
				case NotifyCollectionChangedAction.Remove:
				case NotifyCollectionChangedAction.Replace:
				case NotifyCollectionChangedAction.Move:
				case NotifyCollectionChangedAction.Reset:
					break;
			}
		}
	}
}
