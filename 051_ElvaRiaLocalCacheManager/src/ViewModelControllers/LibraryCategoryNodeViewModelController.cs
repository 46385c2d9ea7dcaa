/*
 * Keeps one LibraryCategoryNodeViewModel per category id, creating and registering it the first
 * time IViewModelController.CreateViewModel asks for it and unregistering it on RemoveViewModel.
 * Registering subscribes to the view model's property changes and child collection, and to the
 * category's child-category and video collections, so added model items become child view models
 * built by controllers found through this instance's service provider. Property changes drive the
 * tree rules: IsChecked is pushed down to checkable children and the tri-state value is then
 * recomputed up the ancestor chain. IsVisible and IsCheckable turning on are copied to the parent,
 * and turning off clears the parent's flag only when none of its children still has it.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;
using System.Windows;

using ElvaRia.LocalCache.Manager.Interfaces;
using ElvaRia.LocalCache.Manager.ModelControllers;
using ElvaRia.LocalCache.Manager.Models;
using ElvaRia.LocalCache.Manager.ViewModels;
using ElvaRia.Upload.Components;

namespace ElvaRia.LocalCache.Manager.ViewModelControllers
{
    class LibraryCategoryNodeViewModelController : IDisposable, IServiceProvider, IViewModelController
    {
        /// <summary>
        /// Set by the first Dispose(bool) call so later calls skip disposing the service container
        /// again.
        /// </summary>
        private bool disposed;

        /// <summary>
        /// Child container chained to the provider given to the constructor; lookups through this
        /// instance go here.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// Cache keyed by LibraryCategory.Id; holds exactly the view models that are currently
        /// registered.
        /// </summary>
        private Dictionary<int, LibraryCategoryNodeViewModel> _categoryNodeViewModels;
        /// <summary>
        /// Categories whose LibraryCategories and LibraryVideos collections already have handlers
        /// attached, so each category is subscribed at most once.
        /// </summary>
        private HashSet<LibraryCategory> _registeredCategories;

        #region IDisposable implementation

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Runs from both Dispose() and the finalizer; exceptions from disposing the container are
        /// swallowed so the flag is still set.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch { }

                disposed = true;
            }
        }

        #endregion

        #region IServiceProvider implementation

        /// <summary>
        /// Returns null only when no container exists; otherwise the container answers, falling
        /// back to the parent provider.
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

        #region IViewModelController implementation

        /// <summary>
        /// Get-or-create: an existing cached view model for the category id is returned unchanged,
        /// so Register, whose Dictionary.Add would throw on a duplicate id, runs only for a new
        /// one.
        /// </summary>
        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            var para = (Parameter)parameter;
            var viewModel = GetViewModel(para);
            if (viewModel == null)
            {
                viewModel = CreateViewModel(para);
                Register(para, viewModel);
            }

            return viewModel;
        }

        ViewModelBase IViewModelController.GetViewModel(object parameter)
        {
            var para = (Parameter)parameter;
            return GetViewModel(para);
        }

        /// <summary>
        /// Checks the cache first because Unregister reads the dictionary with the indexer, which
        /// throws for an unknown id.
        /// </summary>
        void IViewModelController.RemoveViewModel(object parameter)
        {
            var para = (Parameter)parameter;
            if (GetViewModel(para) != null)
            {
                Unregister(para);
            }
        }

        #endregion

        #region Class Parameter

        /// <summary>
        /// Carries the category whose Id is the cache key; the same shape is used for lookup,
        /// creation and removal.
        /// </summary>
        public class Parameter
        {
            public LibraryCategory Category { get; set; }
        }

        #endregion

        public LibraryCategoryNodeViewModelController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);

            _categoryNodeViewModels = new Dictionary<int, LibraryCategoryNodeViewModel>();

            _registeredCategories = new HashSet<LibraryCategory>();
        }

        ~LibraryCategoryNodeViewModelController()
        {
            Dispose(false);
        }

        /// <summary>
        /// Recomputes the tri-state checked value for this category, then walks up through
        /// ParentId, stopping at a negative ParentId or at the first ancestor that has no cached
        /// view model. Example: a change under category 7 with parent 3 and root parent -1
        /// refreshes 7, then 3, then stops.
        /// </summary>
        public void RefreshCategoryNodeIsCheckedState(int categoryId)
        {
            if (_categoryNodeViewModels.ContainsKey(categoryId) == false) { return; }
            
            var cnViewModel = _categoryNodeViewModels[categoryId];
            cnViewModel.UpdateIsChecked(RefreshIsCheckedState);

            var parentCategoryId = ((LibraryCategory)cnViewModel.LibraryTreeNodeBaseData).ParentId;
            if (parentCategoryId >= 0) { RefreshCategoryNodeIsCheckedState(parentCategoryId); }
        }

        public void RefreshCategoryNodeIsCheckableState(int categoryId)
        {
            if (_categoryNodeViewModels.ContainsKey(categoryId) == false) { return; }

            var cnViewModel = _categoryNodeViewModels[categoryId];
            var category = (LibraryCategory)cnViewModel.LibraryTreeNodeBaseData;
            // A null answer from the display controller counts as not checkable.
            cnViewModel.IsCheckable = this.GetService<ILibraryTreeNodeDisplayController>().IsCheckable(category) ?? false;
        }

        /// <summary>
        /// Only children that are visible, enabled and checkable are counted. Any counted null
        /// child makes the result null; all true gives true, all false gives false, and a mix gives
        /// null. The loop breaks as soon as both a true and a false child are seen, e.g. true then
        /// false ends after the second child with null. With no counted children both flags stay
        /// true and the result is true.
        /// </summary>
        private void RefreshIsCheckedState(LibraryCategoryNodeViewModel cnViewModel)
        {
            var hasIndeterminatedChild = false;
            bool? isChecked = null;
            var selectedAll = true;
            var selectedNone = true;
            foreach (var viewModel in cnViewModel.LibraryTreeNodeViewModels)
            {
                if (viewModel.IsVisible && viewModel.IsEnabled && viewModel.IsCheckable)
                {
                    isChecked = viewModel.IsChecked;
                    if (isChecked != null)
                    {
                        isChecked = viewModel.IsChecked;
                        if ((bool)isChecked)
                        {
                            selectedNone = false;
                            if (selectedAll == false) { break; }
                        }
                        else
                        {
                            selectedAll = false;
                            if (selectedNone == false) { break; }
                        }
                    }
                    else
                    {
                        hasIndeterminatedChild = true;
                        break;
                    }
                }
            }

            if (hasIndeterminatedChild)
            {
                cnViewModel.IsChecked = null;
            }
            else if (selectedAll)
            {
                cnViewModel.IsChecked = true;
            }
            else if (selectedNone)
            {
                cnViewModel.IsChecked = false;
            }
            else
            {
                cnViewModel.IsChecked = null;
            }
        }

        private LibraryCategoryNodeViewModel CreateViewModel(Parameter para)
        {
            var cntrl = this.GetService<ILibraryTreeNodeDisplayController>();
            var category = para.Category;
            var parentId = category.ParentId;
            var categoryId = category.Id;
            var title = category.Title;
            // New nodes start unchecked and hidden; visibility is raised later through the
            // IsVisible propagation.
            var isChecked = false;
            var isEnabled = cntrl.IsEnabled(category);
            var isVisible = false;
            // Only the root category starts expanded.
            var isExpanded = (category.Id == Constants.ROOT_CATEGORY_ID);
            var isCheckable = cntrl.IsCheckable(category);
            // The checkbox visibility is derived from the nullable answer, while IsCheckable below
            // collapses null to false.
            var checkboxVisibility = TextUtil.GetCheckboxVisibility(isCheckable);
            var viewModel = new LibraryCategoryNodeViewModel()
            {
                CheckboxVisibility = checkboxVisibility,
                IsChecked = isChecked,
                IsCheckable = isCheckable ?? false,
                IsEnabled = isEnabled,
                IsExpanded = isExpanded,
                IsVisible = isVisible,
                LibraryTreeNodeBaseData = category,
                Title = title,
            };

            // Set after the initializer because the tag is read from the fully built view model.
            viewModel.SortingTag = viewModel.GetSortingTag();

            return viewModel;
        }

        private LibraryCategoryNodeViewModel GetViewModel(Parameter para)
        {
            var categoryId = para.Category.Id;
            if (_categoryNodeViewModels.ContainsKey(categoryId))
            {
                return _categoryNodeViewModels[categoryId];
            }

            return null;
        }

        /// <summary>
        /// Adds to the cache, then hooks the view model's PropertyChanged and child collection.
        /// Model collection handlers are attached only if the category is not already in
        /// _registeredCategories, so re-registering after removal does not double-subscribe.
        /// </summary>
        private void Register(Parameter para, LibraryCategoryNodeViewModel cnViewModel)
        {
            var category = para.Category;
            var id = category.Id;
            _categoryNodeViewModels.Add(id, cnViewModel);

            cnViewModel.PropertyChanged += CategoryNodeViewModel_PropertyChanged;
            cnViewModel.LibraryTreeNodeViewModels.CollectionChanged += LibraryTreeNodeViewModels_CollectionChanged;

            if (_registeredCategories.Contains(category) == false)
            {
                _registeredCategories.Add(category);
                category.LibraryCategories.CollectionChanged += LibraryCategories_CollectionChanged;
                category.LibraryVideos.CollectionChanged += LibraryVideos_CollectionChanged;
            }
        }

        /// <summary>
        /// Mirrors Register in reverse: model collection handlers are detached, then view model
        /// handlers, then the cache entry is removed. The id must be cached, as the indexer throws
        /// otherwise.
        /// </summary>
        private void Unregister(Parameter para)
        {
            var category = para.Category;
            var id = category.Id;
            var cnViewModel = _categoryNodeViewModels[id];

            if (_registeredCategories.Contains(category))
            {
                category.LibraryCategories.CollectionChanged -= LibraryCategories_CollectionChanged;
                category.LibraryVideos.CollectionChanged -= LibraryVideos_CollectionChanged;
                _registeredCategories.Remove(category);
            }

            cnViewModel.LibraryTreeNodeViewModels.CollectionChanged -= LibraryTreeNodeViewModels_CollectionChanged;
            cnViewModel.PropertyChanged -= CategoryNodeViewModel_PropertyChanged;
            
            _categoryNodeViewModels.Remove(id);
        }

        /// <summary>
        /// All added categories are assumed to share the parent of the first one. The list must not
        /// be empty, since FirstOrDefault would return null; the Add handler checks Count first.
        /// </summary>
        private void AddLibraryCategories(System.Collections.IList items)
        {
            var categories = items.Cast<LibraryCategory>().ToList();
            var parentId = categories.FirstOrDefault().ParentId;
            IViewModelController categoryNodeViewModelController = this.GetService<LibraryCategoryNodeViewModelController>();

            // Additions under a parent that has no cached view model are ignored.
            if (!_categoryNodeViewModels.ContainsKey(parentId)) {
                return; 
            }
            var parentCnViewModel = _categoryNodeViewModels[parentId];
            foreach (var category in categories)
            {
                // Goes through the interface, so each child category is reused if cached or
                // created and registered, which subscribes to its own collections in turn.
                var viewModel = (LibraryCategoryNodeViewModel)categoryNodeViewModelController.CreateViewModel(new LibraryCategoryNodeViewModelController.Parameter()
                {
                    Category = category,
                });
                // Adding to the parent's child collection raises
                // LibraryTreeNodeViewModels_CollectionChanged for the parent.
                parentCnViewModel.LibraryTreeNodeViewModels.Add(viewModel);
            }
        }

        /// <summary>
        /// Like AddLibraryCategories, the first video's ParentId is used for the whole batch.
        /// </summary>
        private void AddLibraryVideos(System.Collections.IList items)
        {
            var videos = items.Cast<LibraryVideo>().ToList();
            var parentId = videos.FirstOrDefault().ParentId;
            IViewModelController videoNodeViewModelController = this.GetService<LibraryVideoNodeViewModelController>();
            // The parent category's view model must already be cached here; the dictionary indexer
            // throws KeyNotFoundException otherwise.
            var parentCnViewModel = _categoryNodeViewModels[parentId];
            foreach (var video in videos)
            {
                var viewModel = (LibraryVideoNodeViewModel)videoNodeViewModelController.CreateViewModel(new LibraryVideoNodeViewModelController.Parameter()
                {
                    Video = video,
                });
                parentCnViewModel.LibraryTreeNodeViewModels.Add(viewModel);
            }
        }

        /// <summary>
        /// Only additions are turned into view models; every other action falls through to an empty
        /// branch and leaves the tree as it is.
        /// </summary>
        private void LibraryCategories_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                #region Handle insertions

                case NotifyCollectionChangedAction.Add:
                    {
                        // Guards the empty case because AddLibraryCategories reads the first item.
                        if (e.NewItems.Count > 0) { AddLibraryCategories(e.NewItems); }
                        break;
                    }

                #endregion

                #region Handle deletions, replacements and moves

                case NotifyCollectionChangedAction.Remove:
                case NotifyCollectionChangedAction.Replace:
                case NotifyCollectionChangedAction.Move:
                case NotifyCollectionChangedAction.Reset:
                    {
                        break;
                    }

                #endregion
            }
        }

        /// <summary>
        /// Same dispatch as for categories: only added videos become child view models.
        /// </summary>
        private void LibraryVideos_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                #region Handle insertions

                case NotifyCollectionChangedAction.Add:
                    {
                        if (e.NewItems.Count > 0) { AddLibraryVideos(e.NewItems); }
                        break;
                    }

                #endregion

                #region Handle deletions, replacements and moves

                case NotifyCollectionChangedAction.Remove:
                case NotifyCollectionChangedAction.Replace:
                case NotifyCollectionChangedAction.Move:
                case NotifyCollectionChangedAction.Reset:
                    {
                        break;
                    }

                #endregion
            }
        }

        /// <summary>
        /// Returns null for a root (negative ParentId) or when the parent has no cached view model.
        /// The parent model is fetched from LibraryCategoryController by id, and its Id is then
        /// used as the cache key.
        /// </summary>
        private LibraryCategoryNodeViewModel GetParentCategoryNodeViewModel(LibraryCategoryNodeViewModel cnViewModel)
        {
            var parentCategoryId = ((LibraryCategory)cnViewModel.LibraryTreeNodeBaseData).ParentId;
            if (parentCategoryId < 0) { return null; }
            var parentCategory = (LibraryCategory)((IModelController)this.GetService<LibraryCategoryController>()).GetModel(new LibraryCategoryController.Parameter()
                {
                    Id = parentCategoryId,
                });
            var parentCnViewModel = GetViewModel(new Parameter()
                {
                    Category = parentCategory,
                });
            return parentCnViewModel;
        }

        /// <summary>
        /// A child becoming visible makes its parent visible; a child being hidden hides the parent
        /// only when no child of the parent is still visible. The equal-value check avoids
        /// redundant writes. If the parent raises PropertyChanged for the change, this handler runs
        /// again for it and carries the change further up.
        /// </summary>
        private void CategoryNodeViewModelHandler_IsVisibleChanged(LibraryCategoryNodeViewModel cnViewModel)
        {
            var parentCnViewModel = GetParentCategoryNodeViewModel(cnViewModel);
            if (parentCnViewModel == null) { return; }
            if (cnViewModel.IsVisible == parentCnViewModel.IsVisible) { return; }
            if (cnViewModel.IsVisible)
            {
                parentCnViewModel.IsVisible = cnViewModel.IsVisible;
            }
            else if (!cnViewModel.IsVisible)
            {
                // Despite its name, this stays true only when no sibling is visible, which is the
                // case where the parent gets hidden.
                var parentCategoryIsVisible = true;
                foreach (var viewModel in parentCnViewModel.LibraryTreeNodeViewModels)
                {
                    if (viewModel.IsVisible)
                    {
                        parentCategoryIsVisible = false;
                        break;
                    }
                }
                if (parentCategoryIsVisible)
                {
                    parentCnViewModel.IsVisible = false;
                }
            }
        }

        /// <summary>
        /// Pushes this category's IsChecked onto its children: a child category is set only when
        /// the display controller reports it checkable. A child video first has visibility, enabled
        /// state and checkability refreshed from the display controller, and takes the checked
        /// value only when visible, enabled, select-enabled and checkable.
        /// </summary>
        private void CategoryNodeViewModelHandler_IsCheckedChanged(LibraryCategoryNodeViewModel cnViewModel)
        {
            var controller = this.GetService<ILibraryTreeNodeDisplayController>();
            foreach (var viewModel in cnViewModel.LibraryTreeNodeViewModels)
            {
                if (viewModel is LibraryCategoryNodeViewModel)
                {
                    var childCnViewModel = (LibraryCategoryNodeViewModel)viewModel;
                    var childCategory = (LibraryCategory)childCnViewModel.LibraryTreeNodeBaseData;
                    var isChildCategoryCheckable = controller.IsCheckable(childCategory);
                    if (isChildCategoryCheckable ?? false)
                    {
                        // A checked change on a child category raises its own PropertyChanged, so
                        // the push continues down through registered descendants.
                        childCnViewModel.IsChecked = cnViewModel.IsChecked;
                    }
                }
                else if (viewModel is LibraryVideoNodeViewModel)
                {
                    var childVnViewModel = (viewModel as LibraryVideoNodeViewModel);
                    var childVideo = (LibraryVideo)childVnViewModel.LibraryTreeNodeBaseData;
                    var isChildVideoVisible = controller.IsVisible(childVideo);
                    childVnViewModel.IsVisible = isChildVideoVisible;
                    if (isChildVideoVisible)
                    {
                        var isChildVideoEnabled = controller.IsEnabled(childVideo);
                        childVnViewModel.IsEnabled = isChildVideoEnabled;
                        if (isChildVideoEnabled && viewModel.IsSelectOptionEnabled)
                        {
                            var isVideoCheckable = controller.IsCheckable(childVideo);
                            childVnViewModel.IsCheckable = isVideoCheckable ?? false;
                            if (isVideoCheckable ?? false)
                            {
                                childVnViewModel.IsChecked = cnViewModel.IsChecked;
                            }
                        }
                    }
                }
            }

            // After the push, recompute this node from its children and walk up, so partly applied
            // changes show as indeterminate.
            var cnId = ((LibraryCategory)cnViewModel.LibraryTreeNodeBaseData).Id;
            RefreshCategoryNodeIsCheckedState(cnId);
        }

        /// <summary>
        /// The checkbox visibility is recomputed from the display controller rather than from the
        /// new property value. Then the parent becomes checkable when this child is, and loses
        /// checkability only when none of its children is checkable.
        /// </summary>
        private void CategoryNodeViewModelHandler_IsCheckableChanged(LibraryCategoryNodeViewModel cnViewModel)
        {
            var controller = this.GetService<ILibraryTreeNodeDisplayController>();
            var category = (LibraryCategory)cnViewModel.LibraryTreeNodeBaseData;
            var isCategoryCheckable = controller.IsCheckable(category);
            cnViewModel.CheckboxVisibility = TextUtil.GetCheckboxVisibility(isCategoryCheckable);

            var parentCnViewModel = GetParentCategoryNodeViewModel(cnViewModel);
            if (parentCnViewModel == null) { return; }
            if (cnViewModel.IsCheckable)
            {
                parentCnViewModel.IsCheckable = cnViewModel.IsCheckable;
            }
            else
            {
                // True only when no child of the parent is checkable; in that case the parent
                // copies this node's false value.
                var parentCategoryIsCheckable = true;
                foreach (var viewModel in parentCnViewModel.LibraryTreeNodeViewModels)
                {
                    if (viewModel.IsCheckable)
                    {
                        parentCategoryIsCheckable = false;
                        break;
                    }
                }
                if (parentCategoryIsCheckable)
                {
                    parentCnViewModel.IsCheckable = cnViewModel.IsCheckable;
                }
            }
        }

        /// <summary>
        /// Only added video view models matter: when the display controller reports a video
        /// checkable, its parent category, found by the video's ParentId, gets a visible checkbox
        /// and IsCheckable true. Added category view models are skipped here.
        /// </summary>
        private void AddLibraryTreeNodeViewModels(IList items)
        {
            var newItems = items.Cast<LibraryTreeNodeViewModel>().ToList();
            foreach (var item in newItems)
            {
                if (item is LibraryVideoNodeViewModel)
                {
                    var controller = this.GetService<ILibraryTreeNodeDisplayController>();
                    IModelController viewModelController = this.GetService<LibraryCategoryController>();

                    var video = (LibraryVideo)item.LibraryTreeNodeBaseData;
                    var isVideoCheckable = controller.IsCheckable(video);
                    if (isVideoCheckable ?? false)
                    {
                        var parentId = video.ParentId;
                        var parentCategory = (LibraryCategory)viewModelController.GetModel(new LibraryCategoryController.Parameter()
                            {
                                Id = parentId,
                            });
                        var parentCnViewModel = this.GetViewModel(new Parameter()
                            {
                                Category = parentCategory,
                            });
                        parentCnViewModel.CheckboxVisibility = TextUtil.GetCheckboxVisibility(isVideoCheckable);
                        // Setting IsCheckable can raise CategoryNodeViewModel_PropertyChanged for
                        // the parent, which propagates checkability further up.
                        parentCnViewModel.IsCheckable = isVideoCheckable ?? false;
                    }
                }
            }
        }

        /// <summary>
        /// Dispatches on the raised property name; names other than these three are ignored.
        /// </summary>
        private void CategoryNodeViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var viewModel = (LibraryCategoryNodeViewModel)sender;
            var propertyName = e.PropertyName;
            switch (propertyName)
            {
                #region Handle viewModel IsChecked changed

                case "IsChecked":
                    {
                        // The checked change is routed through the view model's UpdateIsChecked
                        // with the push-down handler as callback, rather than calling the handler
                        // directly.
                        viewModel.UpdateIsChecked(CategoryNodeViewModelHandler_IsCheckedChanged);
                        break;
                    }

                #endregion

                #region Handle viewModel IsVisible changed

                case "IsVisible":
                    {
                        CategoryNodeViewModelHandler_IsVisibleChanged(viewModel);
                        break;
                    }

                #endregion

                #region Handle viewModel IsCheckable changed

                case "IsCheckable":
                    {
                        CategoryNodeViewModelHandler_IsCheckableChanged(viewModel);
                        break;
                    }

                #endregion
            }
        }

        /// <summary>
        /// Fires when child view models are added to a registered category node; only additions are
        /// handled.
        /// </summary>
        private void LibraryTreeNodeViewModels_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                #region Handle insertions

                case NotifyCollectionChangedAction.Add:
                    {
                        AddLibraryTreeNodeViewModels(e.NewItems);
                        break;
                    }

                #endregion

                #region Handle deletions, replacements and moves

                case NotifyCollectionChangedAction.Remove:
                case NotifyCollectionChangedAction.Replace:
                case NotifyCollectionChangedAction.Move:
                case NotifyCollectionChangedAction.Reset:
                    {
                        break;
                    }

                #endregion
            }
        }
    }
}
