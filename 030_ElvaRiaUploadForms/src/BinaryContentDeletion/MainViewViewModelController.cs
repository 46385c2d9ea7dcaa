/*
 * Builds and caches one MainViewViewModel per MainModel, assembling each from commands and child
 * view-model controllers found in a ServiceContainer chained to a parent provider.
 * IViewModelController.CreateViewModel checks the parameter, takes the access token, and returns
 * the cached view model or builds one. A new view model gets its controls, its root category and
 * three record lists, and is stored with a subscription to its model. After that, ProcessMessage
 * changes on the model are copied into the view model's Message, and SelectedListView changes
 * switch the retry button's visibility. Registered data model controllers report their process
 * events here, and only aborts that cover all records produce an error message, through the
 * IErrorMessageDisplayer service.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms.ViewModels;
using System.ComponentModel.Design;
using System.Windows.Input;
using System.Windows;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal class MainViewViewModelController : IDisposable, IServiceProvider, IViewModelController
    {
        #region Fields

        /// <summary>
        /// Guards Dispose so this class disposes the container at most once, whether the call comes
        /// from Dispose or from the finalizer.
        /// </summary>
        private bool disposed;

        /// <summary>
        /// Child container created over the parent provider; services not added to it are looked up
        /// in that parent.
        /// </summary>
        private ServiceContainer services;
        /// <summary>
        /// Token passed by reference to ThreadSafeAccessor around each IViewModelController call;
        /// it starts at 0.
        /// </summary>
        private int dataAccessToken;
        /// <summary>
        /// Cache of built view models, keyed by the MainModel they were built for.
        /// </summary>
        private Dictionary<MainModel, MainViewViewModel> viewViewModels;

        /// <summary>
        /// Also serves as the lock object, so register and unregister calls do not interleave.
        /// </summary>
        private List<IDataModelController> registeredDataModelCtrl;


        #endregion


        #region Methods (Dispose related)

        /// <summary>
        /// Suppressing finalization after disposing means the finalizer will not run Dispose(false)
        /// later.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }


        /// <summary>
        /// The disposing flag is not consulted, so both the Dispose path and the finalizer path
        /// dispose services. Any exception from the container is swallowed, and disposed is set
        /// either way, so later calls return immediately.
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

        #endregion


        #region Methods (IServiceProvider)

        /// <summary>
        /// Returns null when there is no container; otherwise the container answers, falling back
        /// to its parent provider.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            object result = null;

            if (services != null)
            {
                result = services.GetService(serviceType);
            }

            return result;
        }

        #endregion


        #region Methods (IViewModelController)

        /// <summary>
        /// Works as get-or-create: a second call with the same MainModel returns the cached
        /// instance instead of building another. A parameter that is not a MainModel, including
        /// null, throws ArgumentException before the token is taken.
        /// </summary>
        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            MainModel mainModel = parameter as MainModel;
            if (mainModel == null)
            {
                throw new ArgumentException("parameter must be of type MainModel.");
            }


            // The lookup, build and store all run while the token is held, so two callers cannot
            // both miss the cache. Without it, the second SetViewModel would throw on the
            // duplicate dictionary key.
            ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);

            try
            {
                MainViewViewModel viewModel = GetViewModel(mainModel);
                if (viewModel == null)
                {
                    viewModel = CreateViewModel(mainModel);
                    SetViewModel(mainModel, viewModel);
                }

                return viewModel;
            }
            finally
            {
                // Released in finally so an exception during the build does not leave the token
                // held.
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }


        /// <summary>
        /// Returns null when no view model was created for this model; it never builds one.
        /// </summary>
        ViewModelBase IViewModelController.GetViewModel(object parameter)
        {
            MainModel mainModel = parameter as MainModel;
            if (mainModel == null)
            {
                throw new ArgumentException("parameter must be of type MainModel.");
            }


            ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);

            try
            {
                return GetViewModel(mainModel);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }


        /// <summary>
        /// Removing a model that has no cached view model does nothing.
        /// </summary>
        void IViewModelController.RemoveViewModel(object parameter)
        {
            MainModel mainModel = parameter as MainModel;
            if (mainModel == null)
            {
                throw new ArgumentException("parameter must be of type MainModel.");
            }


            ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);

            try
            {
                RemoveViewModel(mainModel);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }

        #endregion


        #region Constructor

        public MainViewViewModelController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);


            dataAccessToken = 0;

            viewViewModels = new Dictionary<MainModel, MainViewViewModel>();

            registeredDataModelCtrl = new List<IDataModelController>();
        }


        /// <summary>
        /// Runs only if Dispose was not called, since Dispose suppresses finalization.
        /// </summary>
        ~MainViewViewModelController()
        {
            Dispose(false);
        }

        #endregion


        #region Methods (public)

        /// <summary>
        /// The Contains check makes registration idempotent: registering the same controller twice
        /// attaches the three handlers only once.
        /// </summary>
        public void RegisteryDataModelController(IDataModelController dataModelCtrl)
        {
            lock (registeredDataModelCtrl)
            {
                if (!registeredDataModelCtrl.Contains(dataModelCtrl))
                {
                    dataModelCtrl.ProcessStarted += this.dataModelCtrl_ProcessStarted;
                    dataModelCtrl.ProcessCompleted += this.dataModelCtrl_ProcessCompleted;
                    dataModelCtrl.ProcessAborted += this.dataModelCtrl_ProcessAborted;


                    registeredDataModelCtrl.Add(dataModelCtrl);
                }
            }
        }


        /// <summary>
        /// Removes the controller from the list first, then detaches its handlers. A controller
        /// that was never registered is ignored.
        /// </summary>
        public void UnregisterDataModelController(IDataModelController dataModelCtrl)
        {
            lock (registeredDataModelCtrl)
            {
                if (registeredDataModelCtrl.Contains(dataModelCtrl))
                {
                    registeredDataModelCtrl.Remove(dataModelCtrl);

                    dataModelCtrl.ProcessStarted -= this.dataModelCtrl_ProcessStarted;
                    dataModelCtrl.ProcessCompleted -= this.dataModelCtrl_ProcessCompleted;
                    dataModelCtrl.ProcessAborted -= this.dataModelCtrl_ProcessAborted;
                }
            }

        }

        #endregion


        #region Methods (private)

        private void AddMainControlsViewViewModel(MainViewViewModel mainViewViewModel)
        {
            // Commands are resolved from the service container by their concrete type.
            ICommand refreshCommand = services.GetService<RefreshRecordListsCommand>();
            ICommand retryFailedCommand = services.GetService<RetryFailedRecordsCommand>();
            ICommand closeCommand = services.GetService<CloseCommand>();
            // Evaluated once, with this controller as the parameter. Later changes in whether the
            // command can run are not copied into CloseCommandEnabled.
            bool closeEnabled = closeCommand.CanExecute(this);


            MainControlsViewViewModel mainControlsViewViewModel = new MainControlsViewViewModel();
            mainControlsViewViewModel.RefreshRecordListsCommand = refreshCommand;
            mainControlsViewViewModel.RefreshRecordListsCommandToolTip = "Refresh video list and start pending videos.";
            // The same refresh command instance backs both RefreshRecordListsCommand and the
            // Refresh button.
            mainControlsViewViewModel.RefreshButtonViewModel = new ButtonViewModel
            {
                Command = refreshCommand,
                Text = "Refresh",
            };
            // The retry button keeps its view model's default RetryButtonVisibility until
            // SelectedListView later changes.
            mainControlsViewViewModel.RetryButtonViewModel = new ButtonViewModel
            {
                Command = retryFailedCommand,
                Text = "Retry All",
            };

            
            mainViewViewModel.MainControlsViewViewModel = mainControlsViewViewModel;
            mainViewViewModel.CloseCommand = closeCommand;
            mainViewViewModel.CloseCommandEnabled = closeEnabled;
        }


        private void AddCategoryViewViewModel(MainViewViewModel mainViewViewModel, CategoryModel rootCategoryModel)
        {
            // The category tree is built by its own controller, which receives the root
            // CategoryModel as its parameter.
            CategoryViewViewModelController controller = services.GetService<CategoryViewViewModelController>();

            // as yields null if the controller returns a different type, which leaves
            // RootCategoryViewViewModel null.
            CategoryViewViewModel categoryViewModel = ((IViewModelController)controller).CreateViewModel(rootCategoryModel) as CategoryViewViewModel;


            mainViewViewModel.RootCategoryViewViewModel = categoryViewModel;
        }


        private void AddRecordListViewViewModels(MainViewViewModel mainViewViewModel, CategoryModel rootCategoryModel)
        {
            RecordListViewViewModelController controller = services.GetService<RecordListViewViewModelController>();
            RecordListViewViewModel recordListModel = null;


            // Lists are added in the order Deleted, ReadyToDelete, Failed, so they sit at indexes
            // 0, 1 and 2 of RecordListViewViewModels.
            recordListModel = ((IViewModelController)controller).CreateViewModel(new RecordListViewViewModelController.ViewModelParameter
            {
                RootCategoryModel = rootCategoryModel,
                ViewType = RecordListViewTypes.Deleted,
            }) as RecordListViewViewModel;
            mainViewViewModel.RecordListCollectionViewViewModel.RecordListViewViewModels.Add(recordListModel);


            recordListModel = ((IViewModelController)controller).CreateViewModel(new RecordListViewViewModelController.ViewModelParameter
            {
                RootCategoryModel = rootCategoryModel,
                ViewType = RecordListViewTypes.ReadyToDelete,
            }) as RecordListViewViewModel;
            mainViewViewModel.RecordListCollectionViewViewModel.RecordListViewViewModels.Add(recordListModel);


            recordListModel = ((IViewModelController)controller).CreateViewModel(new RecordListViewViewModelController.ViewModelParameter
            {
                RootCategoryModel = rootCategoryModel,
                ViewType = RecordListViewTypes.Failed,
            }) as RecordListViewViewModel;
            mainViewViewModel.RecordListCollectionViewViewModel.RecordListViewViewModels.Add(recordListModel);


            // The selection is set before the handler is attached, so this initial Deleted choice
            // does not run the retry visibility update.
            mainViewViewModel.RecordListCollectionViewViewModel.SelectedListView = RecordListViewTypes.Deleted;
            mainViewViewModel.RecordListCollectionViewViewModel.PropertyChanged += RecordListCollectionViewViewModel_PropertyChanged;
        }


        /// <summary>
        /// Controls are added first because the selection handler later writes to
        /// MainControlsViewViewModel on every cached view model.
        /// </summary>
        MainViewViewModel CreateViewModel(MainModel mainModel)
        {
            CategoryModel rootCategoryModel = mainModel.RootCategoryModel;
            MainViewViewModel mainViewViewModel = new MainViewViewModel();

            AddMainControlsViewViewModel(mainViewViewModel);
            AddCategoryViewViewModel(mainViewViewModel, rootCategoryModel);
            AddRecordListViewViewModels(mainViewViewModel, rootCategoryModel);

            return mainViewViewModel;
        }

        /// <summary>
        /// Null means no view model is cached for this model; the dictionary matches keys by
        /// MainModel's equality.
        /// </summary>
        MainViewViewModel GetViewModel(MainModel mainModel)
        {
            Dictionary<MainModel, MainViewViewModel> dict = viewViewModels;


            if (dict.ContainsKey(mainModel))
            {
                return dict[mainModel];
            }
            else
            {
                return null;
            }
        }


        /// <summary>
        /// Dictionary.Add throws on an existing key, which is why callers check GetViewModel first
        /// while holding the token. Subscribing here links ProcessMessage updates to the cached
        /// entry.
        /// </summary>
        void SetViewModel(MainModel mainModel, MainViewViewModel mainViewViewModel)
        {
            viewViewModels.Add(mainModel, mainViewViewModel);

            mainModel.PropertyChanged += mainModel_PropertyChanged;
        }


        /// <summary>
        /// Detaches from the model before removing it from the cache, so no ProcessMessage change
        /// arrives for a model that has no view model.
        /// </summary>
        void RemoveViewModel(MainModel mainModel)
        {
            Dictionary<MainModel, MainViewViewModel> dict = viewViewModels;


            if (GetViewModel(mainModel) != null)
            {
                mainModel.PropertyChanged -= mainModel_PropertyChanged;

                dict.Remove(mainModel);
            } 
        }


        /// <summary>
        /// Start and completion events are subscribed to but need no reaction here.
        /// </summary>
        void dataModelCtrl_ProcessStarted(object sender, DataModelControllerEventArgs e)
        {
        }


        void dataModelCtrl_ProcessCompleted(object sender, DataModelControllerEventArgs e)
        {
        }


        void dataModelCtrl_ProcessAborted(object sender, DataModelControllerEventArgs e)
        {
            // Only aborts that cover all records are reported; a per-record abort produces no
            // message here.
            if (e.IncludingAllRecords)
            {//error occurred during refreshing all records
                Exception error = e.Error;
                IErrorMessageDisplayer errorMessageDisplayer = services.GetService<IErrorMessageDisplayer>();

                if (errorMessageDisplayer != null)
                {
                    // For an error whose Message is "timeout", the text becomes "Error occurred
                    // while updating all data. Error: timeout". Nothing is shown if no
                    // IErrorMessageDisplayer service is found.
                    errorMessageDisplayer.Message = string.Format("Error occurred while updating all data. Error: {0}", error.Message);
                }
            }
        }



        /// <summary>
        /// Applies the selected list type of the one container that changed to the retry button of
        /// every cached main view model.
        /// </summary>
        private void UpdateAfterRecordListCollectionViewViewModelSelectedListView(
            RecordListCollectionViewViewModel viewModel)
        {
            foreach (KeyValuePair<MainModel, MainViewViewModel> pair in viewViewModels)
            {
                // Hidden by default. Only Failed switches it to Visible, so Deleted,
                // ReadyToDelete, Undefined and any other value keep it Collapsed.
                Visibility retryButtonVisibility = Visibility.Collapsed;


                switch (viewModel.SelectedListView)
                {
                    case RecordListViewTypes.Failed:
                        {
                            retryButtonVisibility = Visibility.Visible;
                        }
                        break;
                    case RecordListViewTypes.Deleted:
                        {
                        }
                        break;
                    case RecordListViewTypes.ReadyToDelete:
                        {
                        }
                        break;
                    case RecordListViewTypes.Undefined:
                        {
                        }
                        break;
                }


                // Relies on MainControlsViewViewModel being set, which CreateViewModel does before
                // the view model is cached.
                pair.Value.MainControlsViewViewModel.RetryButtonVisibility = retryButtonVisibility;
            }
        }

        #endregion


        #region Event Handler

        private void RecordListCollectionViewViewModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // The direct cast expects the sender to be a RecordListCollectionViewViewModel, which
            // is the only type AddRecordListViewViewModels subscribes this handler to.
            RecordListCollectionViewViewModel viewModel = (RecordListCollectionViewViewModel)sender;


            // Other property names are ignored.
            switch (e.PropertyName)
            {
                case "SelectedListView":
                    {
                        UpdateAfterRecordListCollectionViewViewModelSelectedListView(viewModel);
                    }
                    break;
                default:
                    {
                    }
                    break;
            }
        }


        private void mainModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Only ProcessMessage changes are forwarded, and MessageVisibility is not touched
            // here, so the text updates without being shown or hidden.
            if (e.PropertyName == "ProcessMessage")
            {//process message updated

                MainModel mainModel = sender as MainModel;


                // sender is the MainModel subscribed in SetViewModel, and RemoveViewModel detaches
                // this handler before removing the entry, so a cached view model is expected here.
                GetViewModel(mainModel).Message = mainModel.ProcessMessage;
            }
        }

        #endregion
    }
}
