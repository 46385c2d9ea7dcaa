/*
 * Keeps one tree-node view model per library category for each record list type and keeps those
 * nodes in step with the category and record models and with each other. View models are created
 * and looked up through the IViewModelController methods, keyed by list type and category id.
 * Registering a node subscribes to its property and child-collection changes and, once per model,
 * to the model's child collections. Changes then move through the tree: check state moves down to
 * children and is recomputed upward, while visibility and checkability move up to parents. Events
 * from the library data remover switch the select option on every node off while a removal runs
 * and back on when it ends.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel.Design;
using System.Linq;
using System.Windows;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ModelControllers;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;
using ModelControllerParameter = ElvaRia.Upload.Forms.BinaryContentDeletionAll.ModelControllers.LibraryCategoryModelController.Parameter;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
	internal class LibraryCategoryTreeNodeViewViewModelController : IDisposable, IServiceProvider, IViewModelController
	{
		/// <summary>
		/// Lookup key for the controller's methods: the list type picks the per-type dictionary and
		/// the model's Id picks the entry, so two parameters with the same type and id resolve to
		/// the same view model.
		/// </summary>
		public class Parameter
		{
			public RecordListTypes RecordListType { get; set; }
			public LibraryCategoryModel LibraryCategoryModel { get; set; }
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Setting disposed makes repeat calls do nothing. Any exception from disposing the service
		/// container is swallowed, so disposal always reaches the flag.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (!this.disposed)
			{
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
			// Falls back to null when no container exists, so callers get "no service" rather than
			// an exception.
			if (this.services != null)
			{
				return this.services.GetService(serviceType);
			}
			return null;
		}

		/// <summary>
		/// Get-or-create: a second request for the same list type and category id returns the
		/// registered instance instead of building a new one. Register is only reached for new
		/// instances, so its Dictionary.Add never sees a duplicate key.
		/// </summary>
		ViewModelBase IViewModelController.CreateViewModel(object parameter)
		{
			Parameter para = (Parameter)parameter;
			LibraryCategoryTreeNodeViewViewModel viewModel = GetViewModel(para);
			if (viewModel == null)
			{
				viewModel = CreateViewModel(para);
				Register(para, viewModel);
			}
			return viewModel;
		}

		ViewModelBase IViewModelController.GetViewModel(object parameter)
		{
			Parameter para = (Parameter)parameter;
			return GetViewModel(para);
		}

		/// <summary>
		/// Does nothing when no view model is registered for the key, so removing twice is
		/// harmless.
		/// </summary>
		void IViewModelController.RemoveViewModel(object parameter)
		{
			Parameter para = (Parameter)parameter;
			LibraryCategoryTreeNodeViewViewModel viewModel = GetViewModel(para);
			if (viewModel != null)
			{
				Unregister(para);
			}
		}

		public LibraryCategoryTreeNodeViewViewModelController(IServiceProvider parentProvider)
		{
			// The container is chained to the parent provider, so services not registered here are
			// looked up in the parent.
			this.services = new ServiceContainer(parentProvider);
			this.viewModels = new Dictionary<RecordListTypes, Dictionary<int, LibraryCategoryTreeNodeViewViewModel>>();
			// One dictionary is created for each of the four list types. Lookups index
			// this.viewModels directly, so a RecordListTypes value outside these four throws
			// KeyNotFoundException.
			this.viewModels.Add(RecordListTypes.All, new Dictionary<int, LibraryCategoryTreeNodeViewViewModel>());
			this.viewModels.Add(RecordListTypes.Failed, new Dictionary<int, LibraryCategoryTreeNodeViewViewModel>());
			this.viewModels.Add(RecordListTypes.Pending, new Dictionary<int, LibraryCategoryTreeNodeViewViewModel>());
			this.viewModels.Add(RecordListTypes.Removed, new Dictionary<int, LibraryCategoryTreeNodeViewViewModel>());
			this.registeredModels = new List<LibraryCategoryModel>();

			// Expects the parent provider to supply an ILibraryDataRemover. Its start, complete
			// and abort events drive UpdateSelectOption for the controller's whole lifetime.
			ILibraryDataRemover dataRemover = parentProvider.GetService<ILibraryDataRemover>();
			dataRemover.ProcessStarted += this.libraryDataRemover_ProcessStarted;
			dataRemover.ProcessCompleted += this.libraryDataRemover_ProcessCompleted;
			dataRemover.ProcessAborted += this.libraryDataRemover_ProcessAborted;
		}

		~LibraryCategoryTreeNodeViewViewModelController()
		{
			Dispose(false);
		}

		/// <summary>
		/// Recomputes the tri-state check of the given category, then walks up through ParentId,
		/// repeating for each ancestor, until a negative ParentId or an id not registered for this
		/// list type ends the walk.
		/// </summary>
		public void RefreshIsChecked(RecordListTypes recordListType, int categoryId)
		{
			Dictionary<int, LibraryCategoryTreeNodeViewViewModel> dictionary = this.viewModels[recordListType];
			if (!dictionary.ContainsKey(categoryId))
			{
				return;
			}
			LibraryCategoryTreeNodeViewViewModel viewModel = dictionary[categoryId];
			// Hands the private tri-state recomputation to the view model's UpdateIsChecked, which
			// is the same pattern the IsChecked property handler uses.
			viewModel.UpdateIsChecked(new Action<LibraryCategoryTreeNodeViewViewModel>(this.RefreshIsChecked));
			LibraryCategoryModel model = (LibraryCategoryModel)viewModel.LibraryDataModel;
			int parentId = model.ParentId;
			if (parentId >= 0)
			{
				this.RefreshIsChecked(recordListType, parentId);
			}
		}

		/// <summary>
		/// Takes the displayer's nullable answer and treats null as not checkable. The node's
		/// IsCheckable property change then goes through viewModel_PropertyChanged.
		/// </summary>
		public void RefreshIsCheckable(RecordListTypes recordListType, int categoryId)
		{
			Dictionary<int, LibraryCategoryTreeNodeViewViewModel> dictionary = this.viewModels[recordListType];
			if (!dictionary.ContainsKey(categoryId))
			{
				return;
			}
			LibraryCategoryTreeNodeViewViewModel viewModel = dictionary[categoryId];
			LibraryCategoryModel model = (LibraryCategoryModel)viewModel.LibraryDataModel;
			bool? isCheckable = this.GetService<IRecordListDisplayer>().IsCheckable(recordListType, model);
			viewModel.IsCheckable = ((isCheckable != null) ? isCheckable.Value : false);
		}

		/// <summary>
		/// Derives a category's check state from its visible and enabled children only; hidden or
		/// disabled children are ignored. It stops early as soon as the result must be
		/// indeterminate. Example: children true, true gives true; children false, true first sets
		/// allChecked false, then sets noneChecked false and breaks, giving null. With no countable
		/// children, allChecked stays true and the node becomes checked.
		/// </summary>
		private void RefreshIsChecked(LibraryCategoryTreeNodeViewViewModel viewModel)
		{
			bool? hasIndeterminateChild = null;
			bool? allChecked = true;
			bool? noneChecked = true;
			foreach (LibraryTreeNodeViewViewModel libraryTreeNodeViewViewModel in viewModel.LibraryTreeNodeViewViewModels)
			{
				if (libraryTreeNodeViewViewModel.IsVisible && libraryTreeNodeViewViewModel.IsEnabled)
				{
					bool? isChecked = libraryTreeNodeViewViewModel.IsChecked;
					if (isChecked == null)
					{
						// A single indeterminate child makes the parent indeterminate, so there is
						// no need to look further.
						hasIndeterminateChild = new bool?(true);
						break;
					}
					if (isChecked.Value)
					{
						noneChecked = new bool?(false);
						if (allChecked == null || !allChecked.Value)
						{
							break;
						}
					}
					else
					{
						allChecked = new bool?(false);
						if (noneChecked == null || !noneChecked.Value)
						{
							break;
						}
					}
				}
			}
			if (hasIndeterminateChild != null && hasIndeterminateChild.Value)
			{
				viewModel.IsChecked = null;
				return;
			}
			if (allChecked != null && allChecked.Value)
			{
				viewModel.IsChecked = new bool?(true);
				return;
			}
			if (noneChecked != null && noneChecked.Value)
			{
				viewModel.IsChecked = new bool?(false);
				return;
			}
			// Reached only when both checked and unchecked children were seen.
			viewModel.IsChecked = null;
		}

		/// <summary>
		/// New nodes start unchecked and hidden, and only the root category starts expanded.
		/// Enabled and checkable come from IRecordListDisplayer for this list type. A null
		/// checkability becomes false for IsCheckable, but the checkbox visibility is computed from
		/// the nullable value itself.
		/// </summary>
		private LibraryCategoryTreeNodeViewViewModel CreateViewModel(Parameter para)
		{
			IRecordListDisplayer service = this.GetService<IRecordListDisplayer>();
			RecordListTypes recordListType = para.RecordListType;
			LibraryCategoryModel libraryCategoryModel = para.LibraryCategoryModel;
			int parentId = libraryCategoryModel.ParentId;
			int id = libraryCategoryModel.Id;
			string title = libraryCategoryModel.Title;
			bool? isChecked = new bool?(false);
			bool isEnabled = service.IsEnabled(recordListType, libraryCategoryModel);
			bool isVisible = false;
			bool isExpanded = id == Constants.ROOT_CATEGORY_ID;
			bool? isCheckable = service.IsCheckable(recordListType, libraryCategoryModel);
			Visibility checkboxVisibility = TextUtil.GetCheckboxVisibility(isCheckable);
			LibraryCategoryTreeNodeViewViewModel libraryCategoryTreeNodeViewViewModel = new LibraryCategoryTreeNodeViewViewModel
			{
				CheckboxVisibility = checkboxVisibility,
				IsChecked = isChecked,
				IsCheckable = ((isCheckable != null) ? isCheckable.Value : false),
				IsEnabled = isEnabled,
				IsExpanded = isExpanded,
				IsVisible = isVisible,
				LibraryDataModel = libraryCategoryModel,
				RecordListType = recordListType,
				Title = title
			};
			// Computed after the initializer, once Title and the other properties it may read are
			// set.
			libraryCategoryTreeNodeViewViewModel.SortingTag = libraryCategoryTreeNodeViewViewModel.GetSortingTag();
			return libraryCategoryTreeNodeViewViewModel;
		}

		/// <summary>
		/// Only the model's Id is used as the key, so any model instance carrying the same id finds
		/// the same node.
		/// </summary>
		private LibraryCategoryTreeNodeViewViewModel GetViewModel(Parameter para)
		{
			RecordListTypes recordListType = para.RecordListType;
			LibraryCategoryModel libraryCategoryModel = para.LibraryCategoryModel;
			Dictionary<int, LibraryCategoryTreeNodeViewViewModel> dictionary = this.viewModels[recordListType];
			int id = libraryCategoryModel.Id;
			if (dictionary.ContainsKey(id))
			{
				return dictionary[id];
			}
			return null;
		}

		/// <summary>
		/// Subscribes to the node's property changes and child list. The model's child collections
		/// are subscribed once per model, even when the same category has a node in several list
		/// types, because registeredModels is checked first.
		/// </summary>
		private void Register(Parameter para, LibraryCategoryTreeNodeViewViewModel viewModel)
		{
			RecordListTypes recordListType = para.RecordListType;
			LibraryCategoryModel libraryCategoryModel = para.LibraryCategoryModel;
			Dictionary<int, LibraryCategoryTreeNodeViewViewModel> dictionary = this.viewModels[recordListType];
			int id = libraryCategoryModel.Id;
			dictionary.Add(id, viewModel);
			viewModel.PropertyChanged += this.viewModel_PropertyChanged;
			viewModel.LibraryTreeNodeViewViewModels.CollectionChanged += this.LibraryTreeNodeViewViewModels_CollectionChanged;
			if (!this.registeredModels.Contains(libraryCategoryModel))
			{
				this.registeredModels.Add(libraryCategoryModel);
				libraryCategoryModel.LibraryCategoryModels.CollectionChanged += this.LibraryCategoryModels_CollectionChanged;
				libraryCategoryModel.LibraryRecordModels.CollectionChanged += this.LibraryRecordModels_CollectionChanged;
			}
		}

		/// <summary>
		/// Caller must ensure the node exists; the indexer throws otherwise. Model subscriptions
		/// are dropped only when no other list type still holds a node for the same id. Example: id
		/// 5 in All and Failed; removing it from Failed keeps them, and removing it from All
		/// afterward drops them.
		/// </summary>
		private void Unregister(Parameter para)
		{
			RecordListTypes recordListType = para.RecordListType;
			LibraryCategoryModel libraryCategoryModel = para.LibraryCategoryModel;
			Dictionary<int, LibraryCategoryTreeNodeViewViewModel> dictionary = this.viewModels[recordListType];
			int id = libraryCategoryModel.Id;
			LibraryCategoryTreeNodeViewViewModel libraryCategoryTreeNodeViewViewModel = dictionary[id];
			if (this.registeredModels.Contains(libraryCategoryModel) && !this.viewModels.Any(pair => pair.Key != recordListType && pair.Value.ContainsKey(id)))
			{
				libraryCategoryModel.LibraryCategoryModels.CollectionChanged -= this.LibraryCategoryModels_CollectionChanged;
				libraryCategoryModel.LibraryRecordModels.CollectionChanged -= this.LibraryRecordModels_CollectionChanged;
				this.registeredModels.Remove(libraryCategoryModel);
			}
			libraryCategoryTreeNodeViewViewModel.LibraryTreeNodeViewViewModels.CollectionChanged -= this.LibraryTreeNodeViewViewModels_CollectionChanged;
			libraryCategoryTreeNodeViewViewModel.PropertyChanged -= this.viewModel_PropertyChanged;
			dictionary.Remove(id);
		}

		/// <summary>
		/// Uses the first item's ParentId as the parent for all new categories, so every item in
		/// one change must share a parent. For each list type that already has a node for that
		/// parent, a child node is created through the controller registered for this type and
		/// appended. Adding it raises the parent's child-collection event.
		/// </summary>
		private void AddLibraryCategoryModels(IList items)
		{
			IEnumerable<LibraryCategoryModel> enumerable = from item in items.Cast<LibraryCategoryModel>()
			select item;
			List<LibraryCategoryModel> list = enumerable.ToList<LibraryCategoryModel>();
			int parentId = list.FirstOrDefault<LibraryCategoryModel>().ParentId;
			// Resolved through the service chain rather than this instance, so creation goes
			// through the registered controller's get-or-create path.
			IViewModelController service = this.GetService<LibraryCategoryTreeNodeViewViewModelController>();
			foreach (KeyValuePair<RecordListTypes, Dictionary<int, LibraryCategoryTreeNodeViewViewModel>> keyValuePair in this.viewModels)
			{
				RecordListTypes key = keyValuePair.Key;
				Dictionary<int, LibraryCategoryTreeNodeViewViewModel> value = keyValuePair.Value;
				if (value.ContainsKey(parentId))
				{
					LibraryCategoryTreeNodeViewViewModel libraryCategoryTreeNodeViewViewModel = value[parentId];
					using (List<LibraryCategoryModel>.Enumerator enumerator2 = list.GetEnumerator())
					{
						while (enumerator2.MoveNext())
						{
							LibraryCategoryModel item = enumerator2.Current;
							LibraryCategoryTreeNodeViewViewModel item2 = (LibraryCategoryTreeNodeViewViewModel)service.CreateViewModel(new LibraryCategoryTreeNodeViewViewModelController.Parameter
							{
								LibraryCategoryModel = item,
								RecordListType = key
							});
							libraryCategoryTreeNodeViewViewModel.LibraryTreeNodeViewViewModels.Add(item2);
						}
					}
				}
			}
		}

		/// <summary>
		/// Same pattern for records, but the parent node is read from every list type's dictionary
		/// without a ContainsKey check, so the parent category must be registered in all four.
		/// </summary>
		private void AddLibraryRecordModels(IList items)
		{
			IEnumerable<LibraryRecordModel> enumerable = from item in items.Cast<LibraryRecordModel>()
			select item;
			List<LibraryRecordModel> list = enumerable.ToList<LibraryRecordModel>();
			int parentId = list.FirstOrDefault<LibraryRecordModel>().ParentId;
			IViewModelController service = this.GetService<LibraryRecordTreeNodeViewViewModelController>();
			foreach (KeyValuePair<RecordListTypes, Dictionary<int, LibraryCategoryTreeNodeViewViewModel>> keyValuePair in this.viewModels)
			{
				RecordListTypes key = keyValuePair.Key;
				LibraryCategoryTreeNodeViewViewModel libraryCategoryTreeNodeViewViewModel = keyValuePair.Value[parentId];
				using (List<LibraryRecordModel>.Enumerator enumerator2 = list.GetEnumerator())
				{
					while (enumerator2.MoveNext())
					{
						LibraryRecordModel item = enumerator2.Current;
						LibraryRecordTreeNodeViewViewModel item2 = (LibraryRecordTreeNodeViewViewModel)service.CreateViewModel(new LibraryRecordTreeNodeViewViewModelController.Parameter
						{
							LibraryRecordModel = item,
							RecordListType = key
						});
						libraryCategoryTreeNodeViewViewModel.LibraryTreeNodeViewViewModels.Add(item2);
					}
				}
			}
		}

		private void model_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			LibraryCategoryModel libraryCategoryModel = (LibraryCategoryModel)sender;
			string propertyName = e.PropertyName;
		}

		/// <summary>
		/// Only additions are mirrored into the view-model tree; removals, moves, replaces and
		/// resets are ignored here.
		/// </summary>
		private void LibraryCategoryModels_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
		{
			NotifyCollectionChangedAction action = e.Action;
			if (action != NotifyCollectionChangedAction.Add)
			{
				return;
			}
			if (e.NewItems.Count > 0)
			{
				this.AddLibraryCategoryModels(e.NewItems);
			}
		}

		private void LibraryRecordModels_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
		{
			NotifyCollectionChangedAction action = e.Action;
			if (action != NotifyCollectionChangedAction.Add)
			{
				return;
			}
			if (e.NewItems.Count > 0)
			{
				this.AddLibraryRecordModels(e.NewItems);
			}
		}

		/// <summary>
		/// A negative ParentId marks a category with no parent, so null is returned. Otherwise the
		/// parent model is fetched by id from LibraryCategoryModelController and the parent node is
		/// looked up in the same list type.
		/// </summary>
		private LibraryCategoryTreeNodeViewViewModel GetParentLibraryCategoryTreeNodeViewViewModel(LibraryCategoryTreeNodeViewViewModel viewModel)
		{
			IModelController service = this.GetService<LibraryCategoryModelController>();
			int parentId = ((LibraryCategoryModel)viewModel.LibraryDataModel).ParentId;
			if (parentId < 0)
			{
				return null;
			}
			RecordListTypes recordListType = viewModel.RecordListType;
			LibraryCategoryModel libraryCategoryModel = (LibraryCategoryModel)service.GetModel(new ModelControllerParameter
			{
				Id = parentId
			});
			return this.GetViewModel(new LibraryCategoryTreeNodeViewViewModelController.Parameter
			{
				LibraryCategoryModel = libraryCategoryModel,
				RecordListType = recordListType
			});
		}

		/// <summary>
		/// Makes visibility move upward: a visible child makes its parent visible, and a hidden
		/// child hides the parent only when none of the parent's children is still visible. Setting
		/// the parent's IsVisible raises its own property change, so the update repeats level by
		/// level until the states match or the root is reached.
		/// </summary>
		private void UpdateAfterViewModelIsVisible(LibraryCategoryTreeNodeViewViewModel viewModel)
		{
			LibraryCategoryTreeNodeViewViewModel parentLibraryCategoryTreeNodeViewViewModel = this.GetParentLibraryCategoryTreeNodeViewViewModel(viewModel);
			if (parentLibraryCategoryTreeNodeViewViewModel == null)
			{
				return;
			}
			if (viewModel.IsVisible == parentLibraryCategoryTreeNodeViewViewModel.IsVisible)
			{
				return;
			}
			if (viewModel.IsVisible)
			{
				parentLibraryCategoryTreeNodeViewViewModel.IsVisible = viewModel.IsVisible;
				return;
			}
			if (!viewModel.IsVisible)
			{
				bool allChildrenHidden = true;
				using (IEnumerator<LibraryTreeNodeViewViewModel> enumerator = parentLibraryCategoryTreeNodeViewViewModel.LibraryTreeNodeViewViewModels.GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						if (enumerator.Current.IsVisible)
						{
							allChildrenHidden = false;
							break;
						}
					}
				}
				if (allChildrenHidden)
				{
					parentLibraryCategoryTreeNodeViewViewModel.IsVisible = false;
				}
			}
		}

		/// <summary>
		/// Pushes this node's check state down. Checkable child categories take it directly, which
		/// fires their own IsChecked handling and so cascades further down. Record children first
		/// get visibility, enabled and checkable from the displayer, and take the check only if
		/// they are visible, enabled and checkable. The final RefreshIsChecked then recomputes this
		/// node and its ancestors from the results.
		/// </summary>
		private void UpdateAfterViewModelIsChecked(LibraryCategoryTreeNodeViewViewModel viewModel)
		{
			IRecordListDisplayer service = this.GetService<IRecordListDisplayer>();
			RecordListTypes recordListType = viewModel.RecordListType;
			int id = ((LibraryCategoryModel)viewModel.LibraryDataModel).Id;
			foreach (LibraryTreeNodeViewViewModel libraryTreeNodeViewViewModel in viewModel.LibraryTreeNodeViewViewModels)
			{
				if (libraryTreeNodeViewViewModel is LibraryCategoryTreeNodeViewViewModel)
				{
					LibraryCategoryTreeNodeViewViewModel libraryCategoryTreeNodeViewViewModel = (LibraryCategoryTreeNodeViewViewModel)libraryTreeNodeViewViewModel;
					LibraryCategoryModel model = (LibraryCategoryModel)libraryCategoryTreeNodeViewViewModel.LibraryDataModel;
					bool? isCheckable = service.IsCheckable(recordListType, model);
					if (isCheckable != null && isCheckable.Value)
					{
						libraryCategoryTreeNodeViewViewModel.IsChecked = viewModel.IsChecked;
					}
				}
				else if (libraryTreeNodeViewViewModel is LibraryRecordTreeNodeViewViewModel)
				{
					LibraryRecordTreeNodeViewViewModel libraryRecordTreeNodeViewViewModel = libraryTreeNodeViewViewModel as LibraryRecordTreeNodeViewViewModel;
					LibraryRecordModel recordModel = (LibraryRecordModel)libraryRecordTreeNodeViewViewModel.LibraryDataModel;
					bool isVisible = service.IsVisible(recordListType, recordModel);
					libraryRecordTreeNodeViewViewModel.IsVisible = isVisible;
					if (isVisible)
					{
						bool isEnabled = service.IsEnabled(recordListType, recordModel);
						libraryRecordTreeNodeViewViewModel.IsEnabled = isEnabled;
						if (isEnabled)
						{
							bool? isCheckable = service.IsCheckable(recordListType, recordModel);
							libraryRecordTreeNodeViewViewModel.IsCheckable = ((isCheckable != null) ? isCheckable.Value : false);
							if (isCheckable != null && isCheckable.Value)
							{
								libraryRecordTreeNodeViewViewModel.IsChecked = viewModel.IsChecked;
							}
						}
					}
				}
			}
			this.RefreshIsChecked(recordListType, id);
		}

		/// <summary>
		/// Updates the checkbox visibility and then moves checkability upward. A checkable node
		/// makes its parent checkable. A non-checkable node makes the parent non-checkable only
		/// when none of the parent's children is checkable. Each parent change raises its own event
		/// and repeats the rule one level up.
		/// </summary>
		private void UpdateAfterViewModelIsCheckable(LibraryCategoryTreeNodeViewViewModel viewModel)
		{
			IRecordListDisplayer service = this.GetService<IRecordListDisplayer>();
			RecordListTypes recordListType = viewModel.RecordListType;
			LibraryCategoryModel libraryCategoryModel = (LibraryCategoryModel)viewModel.LibraryDataModel;
			bool? isCheckable = service.IsCheckable(recordListType, libraryCategoryModel);
			Visibility checkboxVisibility = TextUtil.GetCheckboxVisibility(isCheckable);
			viewModel.CheckboxVisibility = checkboxVisibility;
			LibraryCategoryTreeNodeViewViewModel parentLibraryCategoryTreeNodeViewViewModel = this.GetParentLibraryCategoryTreeNodeViewViewModel(viewModel);
			if (parentLibraryCategoryTreeNodeViewViewModel == null)
			{
				return;
			}
			if (viewModel.IsCheckable)
			{
				parentLibraryCategoryTreeNodeViewViewModel.IsCheckable = viewModel.IsCheckable;
				return;
			}
			bool noChildCheckable = true;
			foreach (LibraryTreeNodeViewViewModel libraryTreeNodeViewViewModel in parentLibraryCategoryTreeNodeViewViewModel.LibraryTreeNodeViewViewModels)
			{
				if (libraryTreeNodeViewViewModel.IsCheckable)
				{
					noChildCheckable = false;
					break;
				}
			}
			if (noChildCheckable)
			{
				parentLibraryCategoryTreeNodeViewViewModel.IsCheckable = viewModel.IsCheckable;
			}
		}

		/// <summary>
		/// Reacts only to record nodes added under a category. When a new record is checkable, its
		/// parent category's node in the same list type gets a visible checkbox and becomes
		/// checkable. Through the IsCheckable handler, that can then move up the tree.
		/// </summary>
		private void AddLibraryTreeNodeViewViewModels(IList items)
		{
			foreach (LibraryTreeNodeViewViewModel libraryTreeNodeViewViewModel in (from item in items.Cast<LibraryTreeNodeViewViewModel>()
			select item).ToList<LibraryTreeNodeViewViewModel>())
			{
				if (!(libraryTreeNodeViewViewModel is LibraryCategoryTreeNodeViewViewModel) && libraryTreeNodeViewViewModel is LibraryRecordTreeNodeViewViewModel)
				{
					IRecordListDisplayer service = this.GetService<IRecordListDisplayer>();
					IModelController categoryModelController = this.GetService<LibraryCategoryModelController>();
					LibraryRecordTreeNodeViewViewModel libraryRecordTreeNodeViewViewModel = (LibraryRecordTreeNodeViewViewModel)libraryTreeNodeViewViewModel;
					LibraryRecordModel model = (LibraryRecordModel)libraryRecordTreeNodeViewViewModel.LibraryDataModel;
					RecordListTypes recordListType = libraryRecordTreeNodeViewViewModel.RecordListType;
					bool? isCheckable = service.IsCheckable(recordListType, model);
					if (isCheckable != null && isCheckable.Value)
					{
						int parentId = model.ParentId;
						LibraryCategoryModel libraryCategoryModel = (LibraryCategoryModel)categoryModelController.GetModel(new ModelControllerParameter
						{
							Id = parentId
						});
						LibraryCategoryTreeNodeViewViewModel viewModel = this.GetViewModel(new LibraryCategoryTreeNodeViewViewModelController.Parameter
						{
							LibraryCategoryModel = libraryCategoryModel,
							RecordListType = recordListType
						});
						Visibility checkboxVisibility = TextUtil.GetCheckboxVisibility(isCheckable);
						viewModel.CheckboxVisibility = checkboxVisibility;
						viewModel.IsCheckable = ((isCheckable != null) ? isCheckable.Value : false);
					}
				}
			}
		}

		/// <summary>
		/// Routes property changes by name: IsChecked goes through the node's UpdateIsChecked
		/// wrapper, IsVisible and IsCheckable to their update methods, and every other name is
		/// ignored.
		/// </summary>
		private void viewModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			LibraryCategoryTreeNodeViewViewModel libraryCategoryTreeNodeViewViewModel = (LibraryCategoryTreeNodeViewViewModel)sender;
			string propertyName = e.PropertyName;
			if (propertyName != null)
			{
				if (!(propertyName == "IsChecked"))
				{
					if (!(propertyName == "IsVisible"))
					{
						if (propertyName != "IsCheckable")
						{
							return;
						}
						this.UpdateAfterViewModelIsCheckable(libraryCategoryTreeNodeViewViewModel);
						return;
					}
				}
				else
				{
					libraryCategoryTreeNodeViewViewModel.UpdateIsChecked(new Action<LibraryCategoryTreeNodeViewViewModel>(this.UpdateAfterViewModelIsChecked));
					return;
				}
				this.UpdateAfterViewModelIsVisible(libraryCategoryTreeNodeViewViewModel);
			}
		}

		private void LibraryTreeNodeViewViewModels_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
		{
			NotifyCollectionChangedAction action = e.Action;
			if (action != NotifyCollectionChangedAction.Add)
			{
				return;
			}
			this.AddLibraryTreeNodeViewViewModels(e.NewItems);
		}

		/// <summary>
		/// Applies the flag to every registered node in every list type, including nodes that are
		/// hidden.
		/// </summary>
		private void UpdateSelectOption(bool enabled)
		{
			foreach (Dictionary<int, LibraryCategoryTreeNodeViewViewModel> dictionary in  this.viewModels.Values)
			{
				foreach (KeyValuePair<int, LibraryCategoryTreeNodeViewViewModel> keyValuePair in dictionary)
				{
					LibraryCategoryTreeNodeViewViewModel value = keyValuePair.Value;
					value.IsSelectOptionEnabled = enabled;
				}
			}
		}

		/// <summary>
		/// Selection is disabled while a removal runs. Both completion and abort re-enable it, so
		/// either ending restores selection.
		/// </summary>
		private void libraryDataRemover_ProcessStarted(object sender, LibraryDataRemoverEventArgs e)
		{
			this.UpdateSelectOption(false);
		}

		private void libraryDataRemover_ProcessCompleted(object sender, LibraryDataRemoverEventArgs e)
		{
			this.UpdateSelectOption(true);
		}

		private void libraryDataRemover_ProcessAborted(object sender, LibraryDataRemoverEventArgs e)
		{
			this.UpdateSelectOption(true);
		}

		/// <summary>
		/// Set on the first Dispose call so later calls skip disposing the container again.
		/// </summary>
		private bool disposed;
		/// <summary>
		/// Child service container created in the constructor; GetService and Dispose both go
		/// through it.
		/// </summary>
		private ServiceContainer services;
		/// <summary>
		/// Outer key is the list type and inner key the category id; every registered node lives in
		/// exactly one inner dictionary.
		/// </summary>
		private Dictionary<RecordListTypes, Dictionary<int, LibraryCategoryTreeNodeViewViewModel>> viewModels;
		/// <summary>
		/// Models whose child collections this controller is subscribed to; it keeps the
		/// subscriptions to one per model across list types.
		/// </summary>
		private List<LibraryCategoryModel> registeredModels;
	}
}
