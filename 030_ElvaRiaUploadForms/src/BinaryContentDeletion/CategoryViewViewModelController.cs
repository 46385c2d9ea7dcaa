/*
 * Mirrors a tree of CategoryModel objects into CategoryViewViewModel objects and keeps the two in
 * step. Each registered model has exactly one view model in viewViewModels, and its
 * PropertyChanged and child-collection CollectionChanged events are subscribed. Two reverse maps
 * turn a changed collection back into its owning category. When children are added or removed, the
 * handlers walk the affected subtree, getting view models through the controllers resolved from
 * the service container, and pass each parent-collection edit to UiInvokeExtensioncs.Dispatch.
 * Title changes flow to the category view model and to its records' CategoryTitle.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
	internal class CategoryViewViewModelController : IDisposable, IServiceProvider, IViewModelController
	{
		private bool disposed;
		private ServiceContainer services;
		/// <summary>
		/// The token is passed by reference to ThreadSafeAccessor. Each IViewModelController entry
		/// point acquires it before touching the dictionaries and returns it in a finally block, so
		/// it is given back even when the work throws.
		/// </summary>
		private int dataAccessToken;

		private Dictionary<CategoryModel, CategoryViewViewModel> viewViewModels;
		/// <summary>
		/// These two maps go from a child collection instance to the category that owns it. They
		/// are filled and emptied together with viewViewModels, which lets the collection handlers
		/// find the parent from the event sender alone.
		/// </summary>
		private Dictionary<ObservableCollection<CategoryModel>, CategoryModel> childCategoryModels;
		private Dictionary<ObservableCollection<RecordModel>, CategoryModel> childRecordModels;

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// The explicit and finalizer paths do the same thing, disposing the service container, and
		/// the disposing flag is not consulted. Any exception from the container is discarded, and
		/// the flag makes every later call a no-op.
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

		/// <summary>
		/// This delegates to the container, which was built with the parent provider, so types it
		/// lacks are looked up there.
		/// </summary>
		object IServiceProvider.GetService(Type serviceType)
		{
			if (services != null)
			{
				return services.GetService(serviceType);
			}
			return null;
		}

		/// <summary>
		/// This is get-or-create. An already registered model returns its existing view model, so
		/// two calls for the same model yield one instance and register it only once. A null or
		/// non-CategoryModel parameter throws ArgumentException.
		/// </summary>
		ViewModelBase IViewModelController.CreateViewModel(object parameter)
		{
			var categoryModel = parameter as CategoryModel;
			if (categoryModel == null)
			{
				throw new ArgumentException("parameter must be of type CategoryModel.");
			}

			ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);

			try
			{
				var categoryViewViewModel = GetViewModel(categoryModel);
				if (categoryViewViewModel == null)
				{
					categoryViewViewModel = CreateViewModel(categoryModel);
					SetViewViewModel(categoryModel, categoryViewViewModel);
				}
				return categoryViewViewModel;
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
			}
		}

		/// <summary>
		/// Returns null for a model that was never registered or has been removed.
		/// </summary>
		ViewModelBase IViewModelController.GetViewModel(object parameter)
		{
			var categoryModel = parameter as CategoryModel;
			if (categoryModel == null)
			{
				throw new ArgumentException("parameter must be of type CategoryModel.");
			}

			ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);

			try
			{
				return GetViewModel(categoryModel);
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
			}
		}

		/// <summary>
		/// Removing a model that is not registered changes nothing.
		/// </summary>
		void IViewModelController.RemoveViewModel(object parameter)
		{
			var categoryModel = parameter as CategoryModel;
			if (categoryModel == null)
			{
				throw new ArgumentException("parameter must be of type CategoryModel.");
			}

			ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);

			try
			{
				RemoveViewViewModel(categoryModel);
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
			}
		}

		public CategoryViewViewModelController(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);
			dataAccessToken = 0;
			viewViewModels = new Dictionary<CategoryModel, CategoryViewViewModel>();
			childCategoryModels = new Dictionary<ObservableCollection<CategoryModel>, CategoryModel>();
			childRecordModels = new Dictionary<ObservableCollection<RecordModel>, CategoryModel>();
		}

		~CategoryViewViewModelController()
		{
			Dispose(false);
		}

		/// <summary>
		/// The Contains checks make these four helpers idempotent: adding a child that is already
		/// present, or removing one that is absent, leaves the collection unchanged.
		/// </summary>
		private void AddCategoryViewViewModel(CategoryViewViewModel categoryViewViewModel, CategoryViewViewModel parentCategoryViewViewModel)
		{
			if (!parentCategoryViewViewModel.ChildCategoryViewViewModels.Contains(categoryViewViewModel))
			{
				parentCategoryViewViewModel.ChildCategoryViewViewModels.Add(categoryViewViewModel);
			}
		}

		private void RemoveCategoryViewViewModel(CategoryViewViewModel categoryViewViewModel, CategoryViewViewModel parentCategoryViewViewModel)
		{
			if (parentCategoryViewViewModel.ChildCategoryViewViewModels.Contains(categoryViewViewModel))
			{
				parentCategoryViewViewModel.ChildCategoryViewViewModels.Remove(categoryViewViewModel);
			}
		}

		private void AddRecordViewViewModel(RecordViewViewModel recordViewViewModel, CategoryViewViewModel parentCategoryViewViewModel)
		{
			if (!parentCategoryViewViewModel.ChildRecordViewViewModels.Contains(recordViewViewModel))
			{
				parentCategoryViewViewModel.ChildRecordViewViewModels.Add(recordViewViewModel);
			}
		}

		private void RemoveRecordViewViewModel(RecordViewViewModel recordViewViewModel, CategoryViewViewModel parentCategoryViewViewModel)
		{
			if (parentCategoryViewViewModel.ChildRecordViewViewModels.Contains(recordViewViewModel))
			{
				parentCategoryViewViewModel.ChildRecordViewViewModels.Remove(recordViewViewModel);
			}
		}

		/// <summary>
		/// The numeric Id becomes a string, for example 42 becomes "42". Children are not copied
		/// here; AddCategoryModels fills them afterwards.
		/// </summary>
		private CategoryViewViewModel CreateViewModel(CategoryModel categoryModel)
		{
			var id = categoryModel.Id.ToString();
			var title = categoryModel.Title;

			var categoryViewViewModel = new CategoryViewViewModel
			{
				Id = id,
				Title = title
			};
			return categoryViewViewModel;
		}

		private CategoryViewViewModel GetViewModel(CategoryModel categoryModel)
		{
			var allViewViewModels = viewViewModels;

			if (allViewViewModels.ContainsKey(categoryModel))
			{
				return allViewViewModels[categoryModel];
			}

			return null;
		}

		/// <summary>
		/// The caller must first confirm the model is unregistered, because each Dictionary.Add
		/// throws on a duplicate key. The reverse maps are keyed by the collection instances the
		/// model holds at this moment.
		/// </summary>
		private void SetViewViewModel(CategoryModel categoryModel, CategoryViewViewModel categoryViewViewModel)
		{
			viewViewModels.Add(categoryModel, categoryViewViewModel);

			categoryModel.PropertyChanged += categoryModel_PropertyChanged;
			categoryModel.ChildCategoryModels.CollectionChanged += ChildCategoryModels_CollectionChanged;
			categoryModel.ChildRecordModels.CollectionChanged += ChildRecordModels_CollectionChanged;

			childCategoryModels.Add(categoryModel.ChildCategoryModels, categoryModel);
			childRecordModels.Add(categoryModel.ChildRecordModels, categoryModel);
		}

		/// <summary>
		/// This undoes the three parts of SetViewViewModel: events, reverse maps and registry
		/// entry. It does not detach the view model from any parent view model.
		/// </summary>
		private void RemoveViewViewModel(CategoryModel categoryModel)
		{
			var allViewViewModels = viewViewModels;

			if (allViewViewModels.ContainsKey(categoryModel))
			{
				categoryModel.PropertyChanged -= categoryModel_PropertyChanged;
				categoryModel.ChildCategoryModels.CollectionChanged -= ChildCategoryModels_CollectionChanged;
				categoryModel.ChildRecordModels.CollectionChanged -= ChildRecordModels_CollectionChanged;

				childCategoryModels.Remove(categoryModel.ChildCategoryModels);
				childRecordModels.Remove(categoryModel.ChildRecordModels);

				allViewViewModels.Remove(categoryModel);
			}
		}

		/// <summary>
		/// Recurses over the whole subtree. Adding a category with two child categories, each
		/// holding one record, creates or reuses three category view models and two record view
		/// models. The new view model is registered before recursion, so its children attach to it
		/// and later changes in the subtree are tracked.
		/// </summary>
		private void AddCategoryModels(CategoryModel categoryModel, CategoryViewViewModel parentCategoryViewViewModel)
		{
			// The call goes through the interface so the registry update runs under the access
			// token.
			IViewModelController controller = this.GetService<CategoryViewViewModelController>();
			var categoryViewViewModel = controller.CreateViewModel(categoryModel) as CategoryViewViewModel;

			UiInvokeExtensioncs.Dispatch(() =>
			{
				AddCategoryViewViewModel(categoryViewViewModel, parentCategoryViewViewModel);
			});

			foreach (var childCategoryModel in categoryModel.ChildCategoryModels)
			{
				AddCategoryModels(childCategoryModel, categoryViewViewModel);
			}

			foreach (var childRecordModel in categoryModel.ChildRecordModels)
			{
				AddRecordModel(childRecordModel, categoryViewViewModel);
			}
		}

		/// <summary>
		/// Detaches the subtree from its parent view models but leaves registry entries and event
		/// subscriptions in place, so re-adding the same model reuses its view model. A model with
		/// no view model ends the walk, and its descendants are skipped.
		/// </summary>
		private void RemoveCategoryModels(CategoryModel categoryModel, CategoryViewViewModel parentCategoryViewViewModel)
		{
			IViewModelController controller = this.GetService<CategoryViewViewModelController>();
			var categoryViewViewModel = controller.GetViewModel(categoryModel) as CategoryViewViewModel;
			if (categoryViewViewModel == null)
			{
				return;
			}

			UiInvokeExtensioncs.Dispatch(() =>
			{
				RemoveCategoryViewViewModel(categoryViewViewModel, parentCategoryViewViewModel);
			});

			foreach (var childCategoryModel in categoryModel.ChildCategoryModels)
			{
				RemoveCategoryModels(childCategoryModel, categoryViewViewModel);
			}

			foreach (var childRecordModel in categoryModel.ChildRecordModels)
			{
				RemoveRecordModel(childRecordModel, categoryViewViewModel);
			}
		}

		private void AddRecordModel(RecordModel recordModel, CategoryViewViewModel parentCategoryViewViewModel)
		{
			IViewModelController controller = this.GetService<RecordViewViewModelController>();
			var recordViewViewModel = controller.CreateViewModel(recordModel) as RecordViewViewModel;
			// The record takes its parent's current title when it is attached. Removal resets it
			// to null, and UpdateRecordViewViewModel refreshes it on renames.
			recordViewViewModel.CategoryTitle = parentCategoryViewViewModel.Title;

			UiInvokeExtensioncs.Dispatch(() =>
			{
				AddRecordViewViewModel(recordViewViewModel, parentCategoryViewViewModel);
			});
		}

		private void RemoveRecordModel(RecordModel recordModel, CategoryViewViewModel parentCategoryViewViewModel)
		{
			IViewModelController controller = this.GetService<RecordViewViewModelController>();
			var recordViewViewModel = controller.GetViewModel(recordModel) as RecordViewViewModel;
			if (recordViewViewModel == null)
			{
				return;
			}

			recordViewViewModel.CategoryTitle = null;

			UiInvokeExtensioncs.Dispatch(() =>
			{
				RemoveRecordViewViewModel(recordViewViewModel, parentCategoryViewViewModel);
			});
		}

		/// <summary>
		/// ToArray copies the event's items first, so the loop runs over a fixed array.
		/// </summary>
		private void AddNewChildCategoryItems(System.Collections.IList newObjects, CategoryViewViewModel parentCategoryViewViewModel)
		{
			var controller = this.GetService<CategoryViewViewModelController>();

			foreach (var newObject in newObjects.Cast<CategoryModel>().ToArray())
			{
				AddCategoryModels(newObject, parentCategoryViewViewModel);
			}
		}

		private void RemoveOldChildCategoryItems(System.Collections.IList oldObjects, CategoryViewViewModel parentCategoryViewViewModel)
		{
			var controller = this.GetService<CategoryViewViewModelController>();

			foreach (var oldObject in oldObjects.Cast<CategoryModel>().ToArray())
			{
				RemoveCategoryModels(oldObject, parentCategoryViewViewModel);
			}
		}

		private void AddNewChildRecordItems(System.Collections.IList newObjects, CategoryViewViewModel categoryViewViewModel)
		{
			var controller = this.GetService<RecordViewViewModelController>();

			foreach (var newObject in newObjects.Cast<RecordModel>().ToArray())
			{
				AddRecordModel(newObject, categoryViewViewModel);
			}
		}

		private void RemoveOldChildRecordItems(System.Collections.IList oldObjects, CategoryViewViewModel categoryViewViewModel)
		{
			var controller = this.GetService<RecordViewViewModelController>();

			foreach (var oldObject in oldObjects.Cast<RecordModel>().ToArray())
			{
				RemoveRecordModel(oldObject, categoryViewViewModel);
			}
		}

		/// <summary>
		/// Only records that already have a view model are updated; the rest are skipped.
		/// </summary>
		private void UpdateRecordViewViewModel(CategoryModel categoryModel)
		{
			IViewModelController controller = this.GetService<RecordViewViewModelController>();
			var title = categoryModel.Title;

			foreach (var recordModel in categoryModel.ChildRecordModels)
			{
				var viewViewModel = controller.GetViewModel(recordModel) as RecordViewViewModel;
				if (viewViewModel != null)
				{
					viewViewModel.CategoryTitle = title;
				}
			}
		}

		/// <summary>
		/// Only Add and Remove are handled, so Replace, Move and Reset leave the view models
		/// unchanged. The sender is looked up in the reverse map, which throws for a collection
		/// that was never registered.
		/// </summary>
		private void ChildCategoryModels_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
			var changedCollection = sender as ObservableCollection<CategoryModel>;
			var parentCategoryModel = childCategoryModels[changedCollection];
			var parentCategoryViewViewModel = GetViewModel(parentCategoryModel);

			switch (e.Action)
			{
				case NotifyCollectionChangedAction.Add:
					AddNewChildCategoryItems(e.NewItems, parentCategoryViewViewModel);
					break;

				case NotifyCollectionChangedAction.Remove:
					RemoveOldChildCategoryItems(e.OldItems, parentCategoryViewViewModel);
					break;
			}
		}

		private void ChildRecordModels_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
			var changedCollection = sender as ObservableCollection<RecordModel>;
			var parentCategoryModel = childRecordModels[changedCollection];
			var parentCategoryViewViewModel = GetViewModel(parentCategoryModel);

			switch (e.Action)
			{
				case NotifyCollectionChangedAction.Add:
					AddNewChildRecordItems(e.NewItems, parentCategoryViewViewModel);
					break;

				case NotifyCollectionChangedAction.Remove:
					RemoveOldChildRecordItems(e.OldItems, parentCategoryViewViewModel);
					break;
			}
		}

		/// <summary>
		/// Only Title is mirrored; other property changes are ignored. The handler assumes its
		/// sender is registered, which holds because it is subscribed only in SetViewViewModel and
		/// unsubscribed on removal.
		/// </summary>
		private void categoryModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			if (e.PropertyName == "Title")
			{
				var categoryModel = sender as CategoryModel;
				var categoryViewViewModel = GetViewModel(categoryModel);

				categoryViewViewModel.Title = categoryModel.Title;

				UpdateRecordViewViewModel(categoryModel);
			}
		}
	}
}
