/*
 * Keeps one record list view model per record list view type and keeps each list in step with a
 * tree of category and record models. CreateViewModel builds a list for a view type by walking the
 * tree from the given root category, adding the records of matching type and subscribing to every
 * category's child collections and every record's property changes. Later collection changes and
 * ViewType changes move record view models between lists, while events from registered data model
 * controllers swap the list message and refresh the count shown in the title. The type-to-list
 * dictionary is read and written inside a paired acquire and return on dataAccessToken in the
 * interface methods.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

using ElvaRia.Upload.Forms.ViewModels;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms.BinaryContentDeletion.Resources;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal class RecordListViewViewModelController : IDisposable, IServiceProvider, IViewModelController
    {
        #region Nested Types

        /// <summary>
        /// Argument for the IViewModelController methods; ViewType is the key that picks the list,
        /// while RootCategoryModel is read only when a list is first built.
        /// </summary>
        public class ViewModelParameter
        {
            #region Properties

            public RecordListViewTypes ViewType
            {
                get;
                set;
            }

            public CategoryModel RootCategoryModel
            {
                get;
                set;
            }

            #endregion
        }

        #endregion Nested Types

        #region Fields

        /// <summary>
        /// Set once the container has been disposed, so repeated Dispose calls do nothing.
        /// </summary>
        private bool disposed;

        /// <summary>
        /// Child container chained to the parent provider; GetService on this controller resolves
        /// through it, including the record-level controller.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// Passed by reference to ThreadSafeAccessor around every interface call that touches
        /// viewViewModels.
        /// </summary>
        private int dataAccessToken;

        /// <summary>
        /// At most one list view model per view type; SetViewViewModel uses Add, so a second entry
        /// for one type would throw.
        /// </summary>
        private Dictionary<RecordListViewTypes, RecordListViewViewModel> viewViewModels;

        /// <summary>
        /// Categories whose ChildCategoryModels and ChildRecordModels events are subscribed; the
        /// Contains check in the register helpers keeps a category from being subscribed twice.
        /// </summary>
        private List<CategoryModel> registeredCategoryModels;

        /// <summary>
        /// Records whose PropertyChanged is subscribed; it gains and loses entries together with
        /// registeredRecordModelsViewType.
        /// </summary>
        private List<RecordModel> registeredRecordModels;

        /// <summary>
        /// Last view type seen for each registered record; recordModel_PropertyChanged needs it
        /// because by the time the event fires the record already reports its new type.
        /// </summary>
        private Dictionary<RecordModel, RecordListViewTypes> registeredRecordModelsViewType;

        #endregion

        #region Methods

        #region Public Methods

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        #region Protected Methods

        /// <summary>
        /// The disposing flag is not consulted, so the finalizer path and Dispose() both dispose
        /// the container; any exception from that call is swallowed and the object is still marked
        /// disposed.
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
                { }
                disposed = true;
            }
        }

        #endregion

        #region Private Methods

        #region IServiceProvider

        /// <summary>
        /// Explicit implementation: returns null only if the container is absent, otherwise defers
        /// lookup to the container and its parent.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        #endregion

        #endregion Private Methods

        #region IViewModelController

        /// <summary>
        /// Returns the existing list for the view type if there is one, so a later call with the
        /// same type but a different RootCategoryModel gets the first list back unchanged; a null
        /// parameter fails the type check and throws.
        /// </summary>
        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            if (!(parameter is ViewModelParameter))
            {
                throw new ArgumentException("parameter must be of type ViewModelParameter.");
            }

            // The lookup and the later SetViewViewModel happen under one acquire, so the null
            // check and the Add cannot be split by another call; the finally block returns access
            // even when building the list throws.
            ThreadSafeAccessor.AcquireAccess(ref this.dataAccessToken);

            try
            {
                ViewModelParameter para = parameter as ViewModelParameter;

                RecordListViewViewModel viewModel = GetViewModel(para);

                if (viewModel == null)
                {
                    viewModel = CreateViewModel(para);

                    SetViewViewModel(para, viewModel);
                }

                return viewModel;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref this.dataAccessToken);
            }
        }

        /// <summary>
        /// Lookup only: returns null when no list exists for the type and never builds one.
        /// </summary>
        ViewModelBase IViewModelController.GetViewModel(object parameter)
        {
            if (!(parameter is ViewModelParameter))
            {
                throw new ArgumentException("parameter must be of type ViewModelParameter.");
            }

            ThreadSafeAccessor.AcquireAccess(ref this.dataAccessToken);

            try
            {
                ViewModelParameter para = parameter as ViewModelParameter;

                return GetViewModel(para);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref this.dataAccessToken);
            }
        }

        /// <summary>
        /// Drops only the dictionary entry for the type; category and record subscriptions made
        /// while building the list stay in place.
        /// </summary>
        void IViewModelController.RemoveViewModel(object parameter)
        {
            if (!(parameter is ViewModelParameter))
            {
                throw new ArgumentException("parameter must be of type ViewModelParameter.");
            }

            ThreadSafeAccessor.AcquireAccess(ref this.dataAccessToken);

            try
            {
                ViewModelParameter para = parameter as ViewModelParameter;

                RemoveViewViewModel(para);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref this.dataAccessToken);
            }
        }

        #endregion

        #region Constructors & Deconstructors

        /// <summary>
        /// parentProvider becomes the parent of the service container, so services not registered
        /// here are looked up there.
        /// </summary>
        public RecordListViewViewModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            this.dataAccessToken = 0;

            this.viewViewModels = new Dictionary<RecordListViewTypes, RecordListViewViewModel>();

            this.registeredCategoryModels = new List<CategoryModel>();

            this.registeredRecordModels = new List<RecordModel>();

            this.registeredRecordModelsViewType = new Dictionary<RecordModel, RecordListViewTypes>();
        }

        ~RecordListViewViewModelController()
        {
            Dispose(false);
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Subscribes the three process handlers; calling this twice for one controller subscribes
        /// them twice.
        /// </summary>
        public void RegisteryDataModelController(IDataModelController dataModelCtrl)
        {
            dataModelCtrl.ProcessStarted += new EventHandler<DataModelControllerEventArgs>(dataModelCtrl_ProcessStarted);

            dataModelCtrl.ProcessCompleted += new EventHandler<DataModelControllerEventArgs>(dataModelCtrl_ProcessCompleted);

            dataModelCtrl.ProcessAborted += new EventHandler<DataModelControllerEventArgs>(dataModelCtrl_ProcessAborted);
        }

        /// <summary>
        /// Removal works with newly created delegates because delegate equality compares target and
        /// method.
        /// </summary>
        public void UnregisterDataModelController(IDataModelController dataModelCtrl)
        {
            dataModelCtrl.ProcessStarted -= new EventHandler<DataModelControllerEventArgs>(dataModelCtrl_ProcessStarted);

            dataModelCtrl.ProcessCompleted -= new EventHandler<DataModelControllerEventArgs>(dataModelCtrl_ProcessCompleted);

            dataModelCtrl.ProcessAborted -= new EventHandler<DataModelControllerEventArgs>(dataModelCtrl_ProcessAborted);
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Builds the title from the view type's resource text, appending the count in parentheses
        /// with no space, e.g. ReadyToDelete with 3 records gives the ReadyToDelete title followed
        /// by "(3)"; a null count gives the bare title, and a type with no case leaves the title
        /// null, so only "(3)" is produced.
        /// </summary>
        private string GetListViewTitle(RecordListViewTypes viewType, int? numberOfRecords)
        {
            string title = null;

            switch (viewType)
            {
                case RecordListViewTypes.ReadyToDelete:

                    title = ListViewText.ReadyToDeleteTitle;

                    break;

                case RecordListViewTypes.Deleted:

                    title = ListViewText.DeletedTitle;

                    break;

                case RecordListViewTypes.Failed:

                    title = ListViewText.FailedTitle;

                    break;

                case RecordListViewTypes.Undefined:

                    title = ListViewText.UndefinedTitle;

                    break;
            }

            if (numberOfRecords != null)
            {
                title = string.Format("{0}({1})", title, numberOfRecords.Value);
            }

            return title;
        }

        /// <summary>
        /// Picks the resource text shown when a list of the given type has no records; any type
        /// without a case yields null.
        /// </summary>
        private string GetListViewEmptyListMessage(RecordListViewTypes viewType)
        {
            string emptyListMessage = null;

            switch (viewType)
            {
                case RecordListViewTypes.ReadyToDelete:

                    emptyListMessage = ListViewText.ReadyToDeleteEmptyListMessage;

                    break;

                case RecordListViewTypes.Deleted:

                    emptyListMessage = ListViewText.DeletedEmptyListMessage;

                    break;

                case RecordListViewTypes.Failed:

                    emptyListMessage = ListViewText.FailedEmptyListMessage;

                    break;

                case RecordListViewTypes.Undefined:

                    emptyListMessage = ListViewText.UndefinedEmptyListMessage;

                    break;
            }

            return emptyListMessage;
        }

        /// <summary>
        /// Picks the resource text shown while a full load is running; any type without a case
        /// yields null.
        /// </summary>
        private string GetListViewLoadingListMessage(RecordListViewTypes viewType)
        {
            string loadingListMessage = null;

            switch (viewType)
            {
                case RecordListViewTypes.ReadyToDelete:

                    loadingListMessage = ListViewText.ReadyToDeleteLoadingListMessage;

                    break;

                case RecordListViewTypes.Deleted:

                    loadingListMessage = ListViewText.DeletedLoadingListMessage;

                    break;

                case RecordListViewTypes.Failed:

                    loadingListMessage = ListViewText.FailedLoadingListMessage;

                    break;

                case RecordListViewTypes.Undefined:

                    loadingListMessage = ListViewText.UndefinedLoadingListMessage;

                    break;
            }

            return loadingListMessage;
        }

        /// <summary>
        /// Title count is the current number of record view models in the list, so an empty list
        /// shows "(0)" rather than the bare title.
        /// </summary>
        private void UpdateRecordListViewViewModelTitle(RecordListViewViewModel recordListViewViewModel)
        {
            RecordListViewTypes viewType = recordListViewViewModel.RecordListViewType;

            int numberOfRecords = recordListViewViewModel.RecordViewViewModels.Count;

            string title = GetListViewTitle(viewType, numberOfRecords);

            recordListViewViewModel.RecordListViewTitle = title;
        }

        /// <summary>
        /// Exactly one of the two parts is visible: the message when the list has no records, the
        /// records otherwise.
        /// </summary>
        private void UpdateRecordListViewViewModelMessageVisibility(RecordListViewViewModel recordListViewViewModel)
        {
            if (recordListViewViewModel.RecordViewViewModels.Count <= 0)
            {
                recordListViewViewModel.RecordViewViewModelsVisibility = Visibility.Collapsed;

                recordListViewViewModel.RecordListMessageVisibility = Visibility.Visible;
            }
            else
            {
                recordListViewViewModel.RecordListMessageVisibility = Visibility.Collapsed;

                recordListViewViewModel.RecordViewViewModelsVisibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Subscribes to both child collections so that categories and records added or removed
        /// later are followed without another full walk.
        /// </summary>
        private void RegisterSingleCategoryModel(CategoryModel categoryModel)
        {
            List<CategoryModel> modelList = this.registeredCategoryModels;

            if (!modelList.Contains(categoryModel))
            {
                categoryModel.ChildCategoryModels.CollectionChanged += new NotifyCollectionChangedEventHandler(ChildCategoryModels_CollectionChanged);

                categoryModel.ChildRecordModels.CollectionChanged += new NotifyCollectionChangedEventHandler(ChildRecordModels_CollectionChanged);

                modelList.Add(categoryModel);
            }
        }

        /// <summary>
        /// The dictionary Add runs only inside the Contains guard, so a record already present
        /// never causes a duplicate-key exception; its current ViewType is stored as the baseline
        /// for later change handling.
        /// </summary>
        private void RegisterSingleRecordModel(RecordModel recordModel)
        {
            List<RecordModel> modelList = this.registeredRecordModels;

            Dictionary<RecordModel, RecordListViewTypes> viewModelDictionary = this.registeredRecordModelsViewType;

            if (!modelList.Contains(recordModel))
            {
                viewModelDictionary.Add(recordModel, recordModel.ViewType);

                recordModel.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(recordModel_PropertyChanged);

                modelList.Add(recordModel);
            }
        }

        /// <summary>
        /// Unsubscribing also removes the stored view type, so a record that is later added again
        /// starts from its type at that time.
        /// </summary>
        private void UnregisterSingleRecordModel(RecordModel recordModel)
        {
            List<RecordModel> modelList = this.registeredRecordModels;

            Dictionary<RecordModel, RecordListViewTypes> viewModelDictionary = this.registeredRecordModelsViewType;

            if (modelList.Contains(recordModel))
            {
                recordModel.PropertyChanged -= new System.ComponentModel.PropertyChangedEventHandler(recordModel_PropertyChanged);

                viewModelDictionary.Remove(recordModel);

                modelList.Remove(recordModel);
            }
        }

        /// <summary>
        /// Does nothing for a category that was never registered.
        /// </summary>
        private void UnregisterSingleCategoryModel(CategoryModel categoryModel)
        {
            List<CategoryModel> modelList = this.registeredCategoryModels;

            if (modelList.Contains(categoryModel))
            {
                categoryModel.ChildCategoryModels.CollectionChanged -= new NotifyCollectionChangedEventHandler(ChildCategoryModels_CollectionChanged);

                categoryModel.ChildRecordModels.CollectionChanged -= new NotifyCollectionChangedEventHandler(ChildRecordModels_CollectionChanged);

                modelList.Remove(categoryModel);
            }
        }

        /// <summary>
        /// Depth first: subcategories are walked before this category's records, and each record is
        /// placed in its list before being registered so its current type is stored as the
        /// baseline.
        /// </summary>
        private void RegisterCategoryModels(CategoryModel categoryModel)
        {
            RegisterSingleCategoryModel(categoryModel);

            foreach (var subCategoryModel in categoryModel.ChildCategoryModels)
            {
                RegisterCategoryModels(subCategoryModel);
            }

            foreach (var recordModel in categoryModel.ChildRecordModels)
            {
                AddRecordViewViewModel(recordModel);

                RegisterSingleRecordModel(recordModel);
            }
        }

        /// <summary>
        /// Each record is unregistered inside RemoveRecordViewViewModel, so no separate unregister
        /// call is needed here.
        /// </summary>
        private void UnregisterCategoryModels(CategoryModel categoryModel)
        {
            UnregisterSingleCategoryModel(categoryModel);

            foreach (var subCategoryModel in categoryModel.ChildCategoryModels)
            {
                UnregisterCategoryModels(subCategoryModel);
            }

            foreach (var recordModel in categoryModel.ChildRecordModels)
            {
                RemoveRecordViewViewModel(recordModel);
            }
        }

        /// <summary>
        /// If no list exists yet for the record's type the method returns early; callers still
        /// register the record afterwards, so a later ViewType change can move it into an existing
        /// list.
        /// </summary>
        private void AddRecordViewViewModel(RecordModel recordModel)
        {
            RecordListViewTypes viewType = recordModel.ViewType;

            RecordListViewViewModel viewViewModel = GetViewModel(new ViewModelParameter
            {
                ViewType = viewType
            });

            if (viewViewModel == null)
            {
                return;
            }

            // The record-level controller is resolved from this controller's service container.
            IViewModelController viewLevelRecordProcessorCtrl = this.GetService<RecordViewViewModelController>();

            var recordViewViewModel = viewLevelRecordProcessorCtrl.CreateViewModel(recordModel) as RecordViewViewModel;

            // Guards against adding the same record view model instance to the list twice, which
            // also skips the title and visibility refresh in that case.
            if (!viewViewModel.RecordViewViewModels.Contains(recordViewViewModel))
            {
                UiInvokeExtensioncs.Dispatch(() => viewViewModel.RecordViewViewModels.Add(recordViewViewModel));

                UpdateRecordListViewViewModelTitle(viewViewModel);

                UpdateRecordListViewViewModelMessageVisibility(viewViewModel);
            }
        }

        /// <summary>
        /// The record is unregistered first, so even when no list exists for its type it stops
        /// being followed.
        /// </summary>
        private void RemoveRecordViewViewModel(RecordModel recordModel)
        {
            UnregisterSingleRecordModel(recordModel);

            IViewModelController viewLevelRecordProcessorCtrl = this.GetService<RecordViewViewModelController>();

            RecordListViewTypes viewType = recordModel.ViewType;

            RecordListViewViewModel viewViewModel = GetViewModel(new ViewModelParameter
            {
                ViewType = viewType
            });

            if (viewViewModel == null)
            {
                return;
            }

            // Uses GetViewModel rather than CreateViewModel, so a record that never had a record
            // view model is skipped instead of getting one built just to be removed.
            RecordViewViewModel recordViewViewModel = viewLevelRecordProcessorCtrl.GetViewModel(recordModel) as RecordViewViewModel;

            if ((recordViewViewModel != null) && (viewViewModel.RecordViewViewModels.Contains(recordViewViewModel)))
            {
                UiInvokeExtensioncs.Dispatch(() => viewViewModel.RecordViewViewModels.Remove(recordViewViewModel));

                UpdateRecordListViewViewModelTitle(viewViewModel);

                UpdateRecordListViewViewModelMessageVisibility(viewViewModel);
            }
        }

        /// <summary>
        /// Recurses through the whole subtree of the given category, registering every category and
        /// record on the way down.
        /// </summary>
        private void InitializeRecordListViewViewModel(CategoryModel categoryModel, RecordListViewViewModel recordListViewViewModel)
        {
            IViewModelController viewLevelRecordProcessorCtrl = this.GetService<RecordViewViewModelController>();

            var viewType = recordListViewViewModel.RecordListViewType;

            RegisterSingleCategoryModel(categoryModel);

            foreach (var subCategoryModel in categoryModel.ChildCategoryModels)
            {
                InitializeRecordListViewViewModel(subCategoryModel, recordListViewViewModel);
            }

            // Every record is registered here so a later ViewType change is observed, but only
            // records whose type matches this list are added to it.
            var recordModels = from rm in categoryModel.ChildRecordModels
                               select rm;

            foreach (var recordModel in recordModels)
            {
                // A record view model is requested for every record, matching or not; the type
                // check only decides whether it joins this list, and here the Add runs directly
                // rather than through Dispatch.
                var recordViewViewModel = viewLevelRecordProcessorCtrl.CreateViewModel(recordModel) as RecordViewViewModel;

                if (recordModel.ViewType == viewType)
                {
                    recordListViewViewModel.RecordViewViewModels.Add(recordViewViewModel);
                }

                RegisterSingleRecordModel(recordModel);
            }
        }

        #endregion

        #region Others

        #region dataModelCtrl_ProcessXXX

        /// <summary>
        /// Ignored unless the process covers all records; otherwise every existing list shows its
        /// loading text, which is visible only while that list is empty.
        /// </summary>
        private void dataModelCtrl_ProcessStarted(object sender, DataModelControllerEventArgs e)
        {
            if (!e.IncludingAllRecords)
            {
                return;
            }

            foreach (var recordListViewViewModel in this.viewViewModels.Values)
            {
                var viewType = recordListViewViewModel.RecordListViewType;

                recordListViewViewModel.RecordListMessage = GetListViewLoadingListMessage(viewType);
            }
        }

        /// <summary>
        /// Swaps the loading text for the empty-list text and refreshes the count in each title;
        /// visibility is not recalculated here.
        /// </summary>
        private void dataModelCtrl_ProcessCompleted(object sender, DataModelControllerEventArgs e)
        {
            if (!e.IncludingAllRecords)
            {
                return;
            }

            foreach (var recordListViewViewModel in this.viewViewModels.Values)
            {
                var viewType = recordListViewViewModel.RecordListViewType;

                recordListViewViewModel.RecordListMessage = GetListViewEmptyListMessage(viewType);

                UpdateRecordListViewViewModelTitle(recordListViewViewModel);
            }
        }

        /// <summary>
        /// Handled the same way as a completed process: the empty-list text returns and the titles
        /// show the current counts.
        /// </summary>
        private void dataModelCtrl_ProcessAborted(object sender, DataModelControllerEventArgs e)
        {
            if (!e.IncludingAllRecords)
            {
                return;
            }

            foreach (var recordListViewViewModel in this.viewViewModels.Values)
            {
                var viewType = recordListViewViewModel.RecordListViewType;

                recordListViewViewModel.RecordListMessage = GetListViewEmptyListMessage(viewType);

                UpdateRecordListViewViewModelTitle(recordListViewViewModel);
            }
        }

        #endregion

        #region Category/Record Related

        /// <summary>
        /// Cast throws if an item is not a CategoryModel; ToArray fixes the set of items before
        /// registration starts.
        /// </summary>
        private void AddNewCategoryItems(System.Collections.IList newObjects)
        {
            var categoryModels = from m in newObjects.Cast<CategoryModel>()
                                 select m;

            foreach (var categoryModel in categoryModels.ToArray())
            {
                RegisterCategoryModels(categoryModel);
            }
        }

        /// <summary>
        /// Each removed category and its whole subtree is unsubscribed and its records taken out of
        /// their lists.
        /// </summary>
        private void RemoveOldCategoryItems(System.Collections.IList oldObjects)
        {
            var categoryModels = from m in oldObjects.Cast<CategoryModel>()
                                 select m;

            foreach (var categoryModel in categoryModels.ToArray())
            {
                UnregisterCategoryModels(categoryModel);
            }
        }

        /// <summary>
        /// Each new record is placed in the list for its type, when one exists, and then registered
        /// so later ViewType changes are followed.
        /// </summary>
        private void AddNewRecordItems(System.Collections.IList newObjects)
        {
            var recordModels = from m in newObjects.Cast<RecordModel>()
                               select m;

            foreach (var recordModel in recordModels.ToArray())
            {
                AddRecordViewViewModel(recordModel);

                RegisterSingleRecordModel(recordModel);
            }
        }

        /// <summary>
        /// Removal unregisters each record and, when a list for its type exists, takes its view
        /// model out of that list.
        /// </summary>
        private void RemoveOldRecordItems(System.Collections.IList oldObjects)
        {
            var recordModels = from m in oldObjects.Cast<RecordModel>()
                               select m;

            foreach (var recordModel in recordModels.ToArray())
            {
                RemoveRecordViewViewModel(recordModel);
            }
        }

        /// <summary>
        /// Only Add and Remove are handled; Replace, Move and Reset events leave the lists and
        /// subscriptions unchanged.
        /// </summary>
        private void ChildCategoryModels_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:

                    AddNewCategoryItems(e.NewItems);

                    break;

                case NotifyCollectionChangedAction.Remove:

                    RemoveOldCategoryItems(e.OldItems);

                    break;
            }
        }

        /// <summary>
        /// Only Add and Remove are handled; other collection actions are ignored.
        /// </summary>
        private void ChildRecordModels_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:

                    AddNewRecordItems(e.NewItems);

                    break;

                case NotifyCollectionChangedAction.Remove:

                    RemoveOldRecordItems(e.OldItems);

                    break;
            }
        }

        /// <summary>
        /// Reacts only to a change of the property named "ViewType"; every other property change is
        /// ignored.
        /// </summary>
        private void recordModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "ViewType")
            {
                RecordModel recordModel = (RecordModel)sender;

                Dictionary<RecordModel, RecordListViewTypes> viewModelDictionary = this.registeredRecordModelsViewType;

                IViewModelController viewLevelRecordProcessorCtrl = this.GetService<RecordViewViewModelController>();

                // A subscribed record always has an entry here, because the subscription and the
                // dictionary entry are added together and removed together.
                var oldViewType = viewModelDictionary[recordModel];

                var newViewType = recordModel.ViewType;

                var recordViewViewModel = viewLevelRecordProcessorCtrl.GetViewModel(recordModel) as RecordViewViewModel;

                // Returning here leaves the stored type unchanged, so the next change is still
                // compared against the older value.
                if (recordViewViewModel == null)
                {
                    return;
                }

                RecordListViewViewModel oldRecordListViewViewModel = GetViewModel(new ViewModelParameter
                {
                    ViewType = oldViewType
                });

                // When the old and new types are the same list, the record is removed and then
                // added back to that same list.
                if (oldRecordListViewViewModel != null)
                {
                    UiInvokeExtensioncs.Dispatch(() =>
                        {
                            if (oldRecordListViewViewModel.RecordViewViewModels.Contains(recordViewViewModel))
                            {
                                oldRecordListViewViewModel.RecordViewViewModels.Remove(recordViewViewModel);
                            }
                        });

                    UpdateRecordListViewViewModelTitle(oldRecordListViewViewModel);

                    UpdateRecordListViewViewModelMessageVisibility(oldRecordListViewViewModel);
                }

                RecordListViewViewModel newRecordListViewViewModel = GetViewModel(new ViewModelParameter
                {
                    ViewType = newViewType
                });

                if (newRecordListViewViewModel != null)
                {
                    UiInvokeExtensioncs.Dispatch(() =>
                        {
                            if (!newRecordListViewViewModel.RecordViewViewModels.Contains(recordViewViewModel))
                            {
                                newRecordListViewViewModel.RecordViewViewModels.Add(recordViewViewModel);
                            }
                        });

                    UpdateRecordListViewViewModelTitle(newRecordListViewViewModel);

                    UpdateRecordListViewViewModelMessageVisibility(newRecordListViewViewModel);
                }

                // Stored only after both lists are updated, so it becomes the old type for the
                // next change; e.g. a move from ReadyToDelete to Failed stores Failed.
                viewModelDictionary[recordModel] = newViewType;
            }
        }

        #endregion

        #region Controller Related

        /// <summary>
        /// The title starts without a count, and visibility is set once the subtree has been
        /// walked; the count appears only after a later add, remove or process event updates the
        /// title.
        /// </summary>
        private RecordListViewViewModel CreateViewModel(ViewModelParameter para)
        {
            RecordListViewTypes viewType = para.ViewType;

            CategoryModel categoryModel = para.RootCategoryModel;

            string title = GetListViewTitle(viewType, null);

            RecordListViewViewModel viewModel = new RecordListViewViewModel
            {
                RecordListViewTitle = title,

                RecordListViewType = viewType,
            };

            InitializeRecordListViewViewModel(categoryModel, viewModel);

            UpdateRecordListViewViewModelMessageVisibility(viewModel);

            return viewModel;
        }

        /// <summary>
        /// Returns null when no list has been built for the type; RootCategoryModel of the
        /// parameter is not used here.
        /// </summary>
        private RecordListViewViewModel GetViewModel(ViewModelParameter para)
        {
            Dictionary<RecordListViewTypes, RecordListViewViewModel> viewModels = this.viewViewModels;

            RecordListViewTypes viewType = para.ViewType;

            if (viewModels.ContainsKey(viewType))
            {
                return viewModels[viewType];
            }

            return null;
        }

        /// <summary>
        /// Dictionary Add throws if the type already has a list; the interface CreateViewModel only
        /// calls this after GetViewModel returned null.
        /// </summary>
        private void SetViewViewModel(ViewModelParameter para, RecordListViewViewModel recordListViewViewModel)
        {
            Dictionary<RecordListViewTypes, RecordListViewViewModel> viewModels = this.viewViewModels;

            RecordListViewTypes viewType = para.ViewType;

            viewModels.Add(viewType, recordListViewViewModel);
        }

        /// <summary>
        /// Removing a type with no list does nothing.
        /// </summary>
        private void RemoveViewViewModel(ViewModelParameter para)
        {
            Dictionary<RecordListViewTypes, RecordListViewViewModel> viewModels = this.viewViewModels;

            RecordListViewTypes viewType = para.ViewType;

            if (viewModels.ContainsKey(viewType))
            {
                viewModels.Remove(viewType);
            }
        }

        #endregion

        #endregion

        #endregion
    }
}
