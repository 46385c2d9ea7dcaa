/*
 * Builds and caches one tree-node view model per library record for each record list type (All,
 * Failed, Pending and Removed), and keeps these nodes in step with their records and with a data
 * remover's deletion run. Callers go through the IViewModelController methods, which cast the
 * parameter to Parameter and then look up, create or drop a node keyed by list type and record Id.
 * A record is watched once however many lists show it, and each change to one of its properties is
 * passed on to that record's node in every list. While a record is being deleted, its visible
 * nodes sit in a processing list, and their progress follows the current chapter of the deletion
 * state. Checkbox and visibility changes on a node are passed up to the parent category node
 * through services reached via the parent provider.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;
using ElvaRia.Library.Components;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ModelControllers;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;
using MahApps.Metro.Controls.Dialogs;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
    /// <summary>
    /// Acts as its own service provider, so the this.GetService&lt;T&gt;() lookups below resolve
    /// through the child container and therefore also reach services registered with the parent
    /// provider.
    /// </summary>
    internal class LibraryRecordTreeNodeViewViewModelController : IDisposable, IServiceProvider, IViewModelController
    {
        /// <summary>
        /// Key passed as the object parameter of every IViewModelController call. A node is
        /// identified by its list type together with the record's Id. LibraryRecordModel must be
        /// set, and RecordListType must be one of the four types the constructor seeds, or the
        /// dictionary indexer throws.
        /// </summary>
        public class Parameter
        {
            public RecordListTypes RecordListType { get; set; }
            public LibraryRecordModel LibraryRecordModel { get; set; }
        }

        private bool disposed = false;
        /// <summary>
        /// Child container chained to the parent provider. Both GetService on this controller and
        /// Dispose act on it.
        /// </summary>
        private ServiceContainer services;
        
        /// <summary>
        /// The outer key is the list type and the inner key is the record Id, so one record can
        /// have up to four separate nodes, one per list.
        /// </summary>
        private Dictionary<RecordListTypes, Dictionary<int, LibraryRecordTreeNodeViewViewModel>> viewModels;
        /// <summary>
        /// Records this controller is subscribed to, keyed by Id. An entry exists while at least
        /// one list holds a node for that record, which keeps the record-level handlers attached
        /// exactly once per record.
        /// </summary>
        private Dictionary<int, LibraryRecordModel> registeredModels;

        /// <summary>
        /// Nodes of records being deleted that were visible when the record's processing started.
        /// Their progress bar and message follow the deletion state's CurrentChapterId.
        /// </summary>
        private List<LibraryRecordTreeNodeViewViewModel> processingViewModels;

        #region IDisposable

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposed flag makes later calls, including the one from the finalizer, do nothing.
        /// Any exception thrown while disposing the container is swallowed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                { services.Dispose(); }
                catch { }

                disposed = true;
            }
        }

        #endregion

        #region IServiceProvider

        /// <summary>
        /// Returns null rather than throwing when there is no container.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            { return services.GetService(serviceType); }
            else
            { return null; }
        }

        #endregion

        #region IViewModelController

        /// <summary>
        /// Get-or-create: an existing node for the list type and record Id is returned unchanged.
        /// Calling this twice therefore yields the same instance and never reaches the
        /// duplicate-key Add in Register.
        /// </summary>
        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            var para = (LibraryRecordTreeNodeViewViewModelController.Parameter)parameter;
            var viewModel = GetViewModel(para);
            if (viewModel == null)
            {
                viewModel = CreateViewModel(para);
                Register(para, viewModel);
            }
            return viewModel;
        }

        /// <summary>
        /// Returns null when the list holds no node for the record. A parameter of any other type
        /// makes the cast throw InvalidCastException.
        /// </summary>
        ViewModelBase IViewModelController.GetViewModel(object parameter)
        {
            var para = (LibraryRecordTreeNodeViewViewModelController.Parameter)parameter;
            return GetViewModel(para);
        }

        /// <summary>
        /// Does nothing when no node exists, so removing the same node twice has no effect.
        /// </summary>
        void IViewModelController.RemoveViewModel(object parameter)
        {
            var para = (LibraryRecordTreeNodeViewViewModelController.Parameter)parameter;
            var viewModel = GetViewModel(para);
            if (viewModel != null)
            {
                Unregister(para);
            }
        }

        #endregion

        /// <summary>
        /// Seeds one empty dictionary per list type, then subscribes to the remover's run-level and
        /// record-level events. The ILibraryDataRemover must be obtainable from the parent
        /// provider, because the result is used without a null check.
        /// </summary>
        public LibraryRecordTreeNodeViewViewModelController(IServiceProvider parentProvider)
            : base()
        {
            services = new ServiceContainer(parentProvider);
            
            viewModels = new Dictionary<RecordListTypes, Dictionary<int, LibraryRecordTreeNodeViewViewModel>>();
            viewModels.Add(RecordListTypes.All, new Dictionary<int, LibraryRecordTreeNodeViewViewModel>());
            viewModels.Add(RecordListTypes.Failed, new Dictionary<int, LibraryRecordTreeNodeViewViewModel>());
            viewModels.Add(RecordListTypes.Pending, new Dictionary<int, LibraryRecordTreeNodeViewViewModel>());
            viewModels.Add(RecordListTypes.Removed, new Dictionary<int, LibraryRecordTreeNodeViewViewModel>());

            registeredModels = new Dictionary<int, LibraryRecordModel>();

            processingViewModels = new List<LibraryRecordTreeNodeViewViewModel>();

            var libraryDataRemover = parentProvider.GetService<ILibraryDataRemover>();
            libraryDataRemover.ProcessStarted += libraryDataRemover_ProcessStarted;
            libraryDataRemover.ProcessCompleted += libraryDataRemover_ProcessCompleted;
            libraryDataRemover.ProcessAborted += libraryDataRemover_ProcessAborted;
            libraryDataRemover.RecordProcessStarted += libraryDataRemover_RecordProcessStarted;
            libraryDataRemover.RecordProcessCompleted += libraryDataRemover_RecordProcessCompleted;
            libraryDataRemover.RecordProcessAborted += libraryDataRemover_RecordProcessAborted;
        }

        ~LibraryRecordTreeNodeViewViewModelController()
        {
            Dispose(false);
        }

        /// <summary>
        /// New nodes start unchecked, collapsed and with no progress. Their enabled, visible and
        /// checkable state comes from the IRecordListDisplayer for this list type, and their
        /// messages and checkbox visibility come from TextUtil.
        /// </summary>
        LibraryRecordTreeNodeViewViewModel CreateViewModel(LibraryRecordTreeNodeViewViewModelController.Parameter para)
        {
            var recordListDisplayer = this.GetService<IRecordListDisplayer>();

            var recordListType = para.RecordListType;
            var libraryRecordModel = para.LibraryRecordModel;
            var id = libraryRecordModel.Id;
            var parentId = libraryRecordModel.ParentId;
            var title = libraryRecordModel.Title;

            // New nodes always start unchecked, whatever the record's Selected value is.
            var isChecked = (bool?)false;

            bool isEnabled = recordListDisplayer.IsEnabled(recordListType, libraryRecordModel);
            bool isVisible = recordListDisplayer.IsVisible(recordListType, libraryRecordModel);
            var isExpanded = false;

            var message = TextUtil.GetMessage(recordListType, libraryRecordModel);
            var errorMessage = TextUtil.GetErrorMessage(recordListType, libraryRecordModel);

            var progress = 0.0d;
            var progressVisibility = System.Windows.Visibility.Collapsed;

            // The displayer can return null. Checkbox visibility is computed from the nullable
            // value, while the node's IsCheckable stores null as false.
            var isCheckable = recordListDisplayer.IsCheckable(recordListType, libraryRecordModel);
            var checkboxVisibility = TextUtil.GetCheckboxVisibility(isCheckable);
            var viewModel = new LibraryRecordTreeNodeViewViewModel()
            {
                CheckboxVisibility = checkboxVisibility,
                ErrorMessage = errorMessage,
                IsCheckable = isCheckable ?? false,
                IsChecked = isChecked,
                IsEnabled = isEnabled,
                IsExpanded = isExpanded,
                IsVisible = isVisible,
                LibraryDataModel = libraryRecordModel,
                Message = message,
                Progress = progress,
                ProgressVisibility = progressVisibility,
                RecordListType = recordListType,
                Title = title,
            };

            // Computed from the finished node, after the initializer has set every property.
            viewModel.SortingTag = viewModel.GetSortingTag();

            return viewModel;
        }

        /// <summary>
        /// Looks up the node by list type and then by record Id. Returns null instead of throwing
        /// when the record has no node in that list.
        /// </summary>
        LibraryRecordTreeNodeViewViewModel GetViewModel(LibraryRecordTreeNodeViewViewModelController.Parameter para)
        {
            var recordListType = para.RecordListType;
            var libraryRecordModel = para.LibraryRecordModel;
            var menuName = recordListType;
            var viewModels = this.viewModels[menuName];
            var id = libraryRecordModel.Id;
            if (viewModels.ContainsKey(id))
            {
                return viewModels[id];
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Adding an Id already present in the list throws, so callers must check GetViewModel
        /// first, as CreateViewModel does. Record-level handlers are attached only when the first
        /// list registers the record. The node's own handler is attached for every node.
        /// </summary>
        void Register(LibraryRecordTreeNodeViewViewModelController.Parameter para, LibraryRecordTreeNodeViewViewModel viewModel)
        {
            var recordListType = para.RecordListType;
            var libraryRecordModel = para.LibraryRecordModel;
            var menuName = recordListType;
            var viewModels = this.viewModels[menuName];
            var id = libraryRecordModel.Id;

            viewModels.Add(id, viewModel);
            if (!registeredModels.ContainsKey(id))
            {
                registeredModels.Add(id, libraryRecordModel);

                libraryRecordModel.PropertyChanged += model_PropertyChanged;
                ((INotifyCollectionChanged)libraryRecordModel.LibraryChapterModels).CollectionChanged += LibraryChapterModels_CollectionChanged;
            }

            viewModel.PropertyChanged += viewModel_PropertyChanged;
        }

        void Unregister(LibraryRecordTreeNodeViewViewModelController.Parameter para)
        {
            var recordListType = para.RecordListType;
            var libraryRecordModel = para.LibraryRecordModel;
            var menuName = recordListType;
            var viewModels = this.viewModels[menuName];
            var id = libraryRecordModel.Id;

            // The indexer throws if the node is missing. RemoveViewModel checks for it before
            // calling.
            var viewModel = viewModels[id];
            viewModel.PropertyChanged -= viewModel_PropertyChanged;

            // Record handlers are detached only if no other list still holds this Id. The current
            // list is excluded because its entry is removed only afterwards. Example: record 7 has
            // nodes in All and Pending; unregistering the Pending node finds All still holding 7,
            // so the subscriptions stay.
            if (registeredModels.ContainsKey(id) && !this.viewModels.Any(kvp => kvp.Key != recordListType && kvp.Value.ContainsKey(id)))
            {
                libraryRecordModel.PropertyChanged -= model_PropertyChanged;
                ((INotifyCollectionChanged)libraryRecordModel.LibraryChapterModels).CollectionChanged -= LibraryChapterModels_CollectionChanged;

                registeredModels.Remove(id);
            }

            viewModels.Remove(id);
        }

        /// <summary>
        /// Copies the record's Selected value into that record's node in every list. Each changed
        /// node asks the category controller to refresh the parent's checked state for that list.
        /// </summary>
        void UpdateAfterModelSelected(LibraryRecordModel model)
        {
            var recordListDisplayer = this.GetService<IRecordListDisplayer>();
            var controller = this.GetService<LibraryCategoryTreeNodeViewViewModelController>();

            var recordId = model.Id;

            foreach (var kvp in viewModels)
            {
                var vmDic = kvp.Value;
                if (vmDic.ContainsKey(recordId))
                {
                    var recordListType = kvp.Key;
                    var vm = vmDic[recordId];
                    // In the Pending list, the displayer's visibility is re-evaluated against the
                    // new selection before the test below uses it.
                    if (recordListType == RecordListTypes.Pending)
                    {
                        vm.IsVisible = recordListDisplayer.IsVisible(recordListType, model);
                    }
                    // A node is updated only when it is visible and enabled, and the record is
                    // being removed or the node is checkable, and the value actually differs. This
                    // inequality and the matching one in UpdateAfterViewModelIsChecked stop
                    // model-to-node and node-to-model updates from feeding each other.
                    if (vm.IsVisible && vm.IsEnabled && (model.BeingRemoved || vm.IsCheckable) && vm.IsChecked != model.Selected)
                    {
                        vm.IsChecked = model.Selected;

                        var parentId = model.ParentId;
                        controller.RefreshIsChecked(recordListType, parentId);
                    }
                }
            }
        }

        /// <summary>
        /// Runs when the record's BeingRemoved flag changes. For every list's node, it recomputes
        /// visible, enabled and checkable state from the displayer. Any of these assignments that
        /// raises PropertyChanged reaches viewModel_PropertyChanged, which passes checkbox and
        /// visibility changes on to the parent category.
        /// </summary>
        void UpdateAfterModelBeingRemoved(LibraryRecordModel model)
        {
            var recordListDisplayer = this.GetService<IRecordListDisplayer>();

            var recordId = model.Id;

            foreach (var kvp in viewModels)
            {
                var vmDic = kvp.Value;
                if (vmDic.ContainsKey(recordId))
                {
                    var recordListType = kvp.Key;
                    var vm = vmDic[recordId];
                    vm.IsVisible = recordListDisplayer.IsVisible(recordListType, model);
                    vm.IsEnabled = recordListDisplayer.IsEnabled(recordListType, model);
                    var isCheckable = recordListDisplayer.IsCheckable(recordListType, model);
                    // A null checkable result is stored as false, as in CreateViewModel.
                    vm.IsCheckable = isCheckable ?? false;
                }
            }
        }

        /// <summary>
        /// Refreshes the error text and status text of the record's node in every list. TextUtil
        /// receives the list type, so the text can depend on the list.
        /// </summary>
        void UpdateAfterModelRemovalFailed(LibraryRecordModel model)
        {
            var recordId = model.Id;

            foreach (var kvp in viewModels)
            {
                var vmDic = kvp.Value;
                if (vmDic.ContainsKey(recordId))
                {
                    var recordListType = kvp.Key;
                    var vm = vmDic[recordId];

                    vm.ErrorMessage = TextUtil.GetErrorMessage(recordListType, model);
                    vm.Message = TextUtil.GetMessage(recordListType, model);
                }
            }
        }

        /// <summary>
        /// Does the same text refresh as a removal failure, triggered when the Removed flag
        /// changes.
        /// </summary>
        void UpdateAfterModelRemoved(LibraryRecordModel model)
        {
            var recordId = model.Id;
            var removed = model.Removed;

            foreach (var kvp in viewModels)
            {
                var vmDic = kvp.Value;
                if (vmDic.ContainsKey(recordId))
                {
                    var recordListType = kvp.Key;
                    var vm = vmDic[recordId];

                    vm.ErrorMessage = TextUtil.GetErrorMessage(recordListType, model);
                    vm.Message = TextUtil.GetMessage(recordListType, model);
                }
            }
        }

        #region LibraryModel

        /// <summary>
        /// Property names are matched as strings, and changes to any other property are ignored.
        /// </summary>
        void model_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var model = (LibraryRecordModel)sender;
            var propertyName = e.PropertyName;

            switch (propertyName)
            {
                case "Selected":
                    {
                        UpdateAfterModelSelected(model);
                    }
                    break;
                case "BeingRemoved":
                    {
                        UpdateAfterModelBeingRemoved(model);
                    }
                    break;
                case "RemovalFailed":
                    {
                        UpdateAfterModelRemovalFailed(model);
                    }
                    break;
                case "Removed":
                    {
                        UpdateAfterModelRemoved(model);
                    }
                    break;
            }
        }

        #endregion

        #region LibraryChapterModel

        void LibraryChapterModels_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            var action = e.Action;

            switch (action)
            {
                case NotifyCollectionChangedAction.Add:
                    {
                    }
                    break;
                case NotifyCollectionChangedAction.Remove:
                    {
                    }
                    break;
                case NotifyCollectionChangedAction.Replace:
                    {
                    }
                    break;
                case NotifyCollectionChangedAction.Move:
                    {
                    }
                    break;
                case NotifyCollectionChangedAction.Reset:
                    {
                    }
                    break;
            }
        }

        #endregion

        #region LibraryContentDeletionState

        /// <summary>
        /// Returns the percentage of chapters reached: the 1-based position of chapterId in the
        /// chapter list divided by the chapter count. A chapterId of zero or less, or a record
        /// without chapters, gives 0.
        /// </summary>
        double GetProgress(LibraryRecordModel model, int chapterId)
        {
            if (chapterId <= 0)
            {
                return 0;
            }

            var chapterCount = model.LibraryChapterModels.Count;
            if (chapterCount <= 0)
            {
                return 0;
            }

            // The position is 1-based, so reaching the first chapter already shows progress. With
            // 4 chapters, the first gives 25 and the second gives 50.
            var index = 1;
            foreach (var libraryChapterModel in model.LibraryChapterModels)
            {
                if (libraryChapterModel.Id == chapterId)
                {
                    break;
                }

                index++;
            }

            // An id that is not in the list leaves index at count + 1. With 4 chapters that is 5 *
            // 100 / 4 = 125, which the clamp below turns into 100.
            var progress = index * 100.0 / chapterCount;
            if (progress > 100)
            {
                progress = 100;
            }

            return progress;
        }

        /// <summary>
        /// Applies the state's current chapter to every processing node, measured against each
        /// node's own record.
        /// </summary>
        void UpdateAfterLibraryContentDeletionStateCurrentChapterId(LibraryContentDeletionState libraryContentDeletionState)
        {
            var currentChapterId = libraryContentDeletionState.CurrentChapterId;

            foreach (var viewModel in processingViewModels)
            {
                var model = (LibraryRecordModel) viewModel.LibraryDataModel;

                var progress = GetProgress(model, currentChapterId);
                // Rounding happens before the zero test, so a value below 0.5 counts as no
                // progress. With 250 chapters, the first gives 0.4, which rounds to 0 and shows
                // the state's message instead of the bar.
                progress = Math.Round(progress, 0);
                if (progress > 0)
                {
                    viewModel.Progress = progress;
                    viewModel.ProgressVisibility = System.Windows.Visibility.Visible;
                    viewModel.Message = String.Empty;
                }
                else
                {
                    viewModel.Progress = 0;
                    viewModel.ProgressVisibility = System.Windows.Visibility.Collapsed;
                    viewModel.Message = libraryContentDeletionState.Message;
                }
            }
        }

        /// <summary>
        /// Attached for a record in RecordProcessStarted and detached on completion or abort. Only
        /// CurrentChapterId changes are handled.
        /// </summary>
        void libraryContentDeletionState_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var libraryContentDeletionState = (LibraryContentDeletionState)sender;
            var propertyName = e.PropertyName;

            switch (propertyName)
            {
                case "CurrentChapterId":
                    {
                        UpdateAfterLibraryContentDeletionStateCurrentChapterId(libraryContentDeletionState);
                    }
                    break;
            }
        }

        #endregion

        /// <summary>
        /// Called when a record's deletion starts. Each list's node for the record has its
        /// visibility re-evaluated and its error text cleared, and only nodes that end up visible
        /// are tracked for progress. For example, if the displayer hides the Failed node but shows
        /// the All node, only the All node is added.
        /// </summary>
        void AddViewModelsToProcessingList(LibraryRecordModel model)
        {
            var recordId = model.Id;

            var recordListDisplayer = this.GetService<IRecordListDisplayer>();

            foreach (var kvp in viewModels)
            {
                var dicKey = kvp.Key;
                var dicValue = kvp.Value;

                var recordListType = dicKey;
                // Lists that hold no entry for the record are skipped.
                LibraryRecordTreeNodeViewViewModel viewModel;
                if (!dicValue.TryGetValue(recordId, out viewModel))
                {
                    continue;
                }

                bool isVisible = recordListDisplayer.IsVisible(recordListType, model);
                viewModel.IsVisible = isVisible;
                viewModel.ErrorMessage = string.Empty;

                if (isVisible)
                {
                    processingViewModels.Add(viewModel);
                }
            }
        }

        /// <summary>
        /// Drops every processing entry for the record by Id. The matches are copied with ToList
        /// first, because removing from the list while enumerating it would throw.
        /// </summary>
        void RemoveViewModelsFromProcessingList(LibraryRecordModel model)
        {
            var recordId = model.Id;

            foreach (var viewModel in processingViewModels.Where(lrtnvvm => lrtnvvm.LibraryDataModel.Id == recordId).ToList())
            {
                processingViewModels.Remove(viewModel);
            }
        }

        /// <summary>
        /// Reaches every node in every list, whether it is visible or not.
        /// </summary>
        void UpdateSelectOption(bool enabled)
        {
            foreach (var kvp in viewModels) 
            {
                var vmDic = kvp.Value;
                foreach (var kvp2 in vmDic)
                {
                    var vm = kvp2.Value;
                    vm.IsSelectOptionEnabled = enabled;
                }
            }
        }

        #region ILibraryDataRemover

        /// <summary>
        /// Selection is locked for the whole run and unlocked again when the run completes or
        /// aborts.
        /// </summary>
        void libraryDataRemover_ProcessStarted(object sender, LibraryDataRemoverEventArgs e)
        {
            UpdateSelectOption(false);
        }

        void libraryDataRemover_ProcessCompleted(object sender, LibraryDataRemoverEventArgs e)
        {
            UpdateSelectOption(true);
        }

        void libraryDataRemover_ProcessAborted(object sender, LibraryDataRemoverEventArgs e)
        {
            UpdateSelectOption(true);
        }

        /// <summary>
        /// The state's handler is attached here and removed in the completed and aborted handlers,
        /// so each record's state is watched only while that record is processed.
        /// </summary>
        void libraryDataRemover_RecordProcessStarted(object sender, LibraryDataRemoverEventArgs e)
        {
            var libraryContentDeletionState = e.LibraryContentDeletionState;
            var model = e.LibraryRecordModel;

            libraryContentDeletionState.PropertyChanged += libraryContentDeletionState_PropertyChanged;

            AddViewModelsToProcessingList(model);
        }

        /// <summary>
        /// Shows full progress, hides the bar, refreshes both messages from TextUtil for the
        /// finished record, then drops the record's nodes from the processing list and stops
        /// listening to its state.
        /// </summary>
        void libraryDataRemover_RecordProcessCompleted(object sender, LibraryDataRemoverEventArgs e)
        {
            var libraryContentDeletionState = e.LibraryContentDeletionState;
            var model = e.LibraryRecordModel;

            foreach (var viewModel in processingViewModels)
            {
                var recordListType = viewModel.RecordListType;

                viewModel.Progress = 100;
                viewModel.ProgressVisibility = System.Windows.Visibility.Collapsed;
                viewModel.Message = TextUtil.GetMessage(recordListType, model);
                viewModel.ErrorMessage = TextUtil.GetErrorMessage(recordListType, model);
            }

            RemoveViewModelsFromProcessingList(model);

            libraryContentDeletionState.PropertyChanged -= libraryContentDeletionState_PropertyChanged;
        }

        /// <summary>
        /// Works like completion, except that Progress keeps its last value while the bar is
        /// hidden.
        /// </summary>
        void libraryDataRemover_RecordProcessAborted(object sender, LibraryDataRemoverEventArgs e)
        {
            var libraryContentDeletionState = e.LibraryContentDeletionState;
            var model = e.LibraryRecordModel;

            foreach (var viewModel in processingViewModels)
            {
                var recordListType = viewModel.RecordListType;

                viewModel.ProgressVisibility = System.Windows.Visibility.Collapsed;
                viewModel.Message = TextUtil.GetMessage(recordListType, model);
                viewModel.ErrorMessage = TextUtil.GetErrorMessage(recordListType, model);
            }

            RemoveViewModelsFromProcessingList(model);

            libraryContentDeletionState.PropertyChanged -= libraryContentDeletionState_PropertyChanged;
        }

        #endregion

        #region LibraryTreeNodeViewViewModel

        /// <summary>
        /// Copies a node's check state back to the record when they differ, then has the category
        /// controller refresh the parent's checked state for this list. If the record then raises a
        /// Selected change, UpdateAfterModelSelected updates the record's nodes in the other lists,
        /// and this node already matches.
        /// </summary>
        void UpdateAfterViewModelIsChecked(LibraryRecordTreeNodeViewViewModel viewModel)
        {
            var recordListType = viewModel.RecordListType;
            var model = (LibraryRecordModel)viewModel.LibraryDataModel;

            if (model.Selected != viewModel.IsChecked)
            {
                model.Selected = viewModel.IsChecked;

                var parentId = model.ParentId;
                
                var libraryCategoryTreeNodeViewViewModelController = this.GetService<LibraryCategoryTreeNodeViewViewModelController>();
                libraryCategoryTreeNodeViewViewModelController.RefreshIsChecked(recordListType, parentId);
            }
        }

        /// <summary>
        /// Keeps the checkbox visibility consistent with IsCheckable, and has the parent category
        /// re-evaluate its own checkable state for this list.
        /// </summary>
        void UpdateAfterViewModelIsCheckable(LibraryRecordTreeNodeViewViewModel viewModel)
        {
            var checkboxVisibility = TextUtil.GetCheckboxVisibility(viewModel.IsCheckable);
            viewModel.CheckboxVisibility = checkboxVisibility;

            var recordListType = viewModel.RecordListType;
            var parentId = ((LibraryRecordModel)viewModel.LibraryDataModel).ParentId;

            var libraryCategoryTreeNodeViewViewModelController = this.GetService<LibraryCategoryTreeNodeViewViewModelController>();
            libraryCategoryTreeNodeViewViewModelController.RefreshIsCheckable(recordListType, parentId);
        }

        /// <summary>
        /// Looks up the parent category model by the record's ParentId, and its node in the same
        /// list. A visible record makes the parent visible, and a hidden record hides the parent
        /// only when none of its child nodes is still visible. Both lookups are used without null
        /// checks, so the category and its node must already exist.
        /// </summary>
        void UpdateAfterViewModelIsVisible(LibraryRecordTreeNodeViewViewModel viewModel)
        {
            var libraryCategoryModelController = this.GetService<LibraryCategoryModelController>();
            IViewModelController libraryCategoryTreeNodeViewViewModelController = this.GetService<LibraryCategoryTreeNodeViewViewModelController>();

            var recordListType = viewModel.RecordListType;
            var parentId = ((LibraryRecordModel)viewModel.LibraryDataModel).ParentId;
            var libraryCategoryModel = (LibraryCategoryModel)((IModelController)libraryCategoryModelController).GetModel(new LibraryCategoryModelController.Parameter()
            {
                Id = parentId,
            });
            var libraryCategoryTreeNodeViewViewModel = (LibraryCategoryTreeNodeViewViewModel)libraryCategoryTreeNodeViewViewModelController.GetViewModel(new LibraryCategoryTreeNodeViewViewModelController.Parameter()
            {
                LibraryCategoryModel = libraryCategoryModel,
                RecordListType = recordListType,
            });

            if (viewModel.IsVisible)
            {
                // Show the parent category
                if (!libraryCategoryTreeNodeViewViewModel.IsVisible)
                {
                    libraryCategoryTreeNodeViewViewModel.IsVisible = true;
                }
            }
            else
            {
                // Hide the parent category when none of its nodes is visible
                if (libraryCategoryTreeNodeViewViewModel.IsVisible)
                {
                    var collapse = true;
                    // A single visible child is enough to keep the category shown.
                    foreach (var subViewModel in libraryCategoryTreeNodeViewViewModel.LibraryTreeNodeViewViewModels)
                    {
                        if (subViewModel.IsVisible)
                        {
                            collapse = false;
                            break;
                        }
                    }

                    if (collapse)
                    {
                        libraryCategoryTreeNodeViewViewModel.IsVisible = false;
                    }
                }
            }
        }

        /// <summary>
        /// An IsChecked change goes through the node's UpdateIsChecked, with
        /// UpdateAfterViewModelIsChecked as the callback. IsCheckable and IsVisible changes are
        /// handled directly, and other properties are ignored.
        /// </summary>
        void viewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var viewModel = (LibraryRecordTreeNodeViewViewModel)sender;
            var propertyName = e.PropertyName;

            switch (propertyName)
            {
                case "IsChecked":
                    {
                        viewModel.UpdateIsChecked(UpdateAfterViewModelIsChecked);
                    }
                    break;
                case "IsCheckable":
                    {
                        UpdateAfterViewModelIsCheckable(viewModel);
                    }
                    break;
                case "IsVisible":
                    {
                        UpdateAfterViewModelIsVisible(viewModel);
                    }
                    break;
            }
        }

        #endregion
    }
}
