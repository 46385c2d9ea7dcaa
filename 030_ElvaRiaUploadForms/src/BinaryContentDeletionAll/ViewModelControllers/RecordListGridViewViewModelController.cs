/*
 * Keeps one grid view model per record list type and keeps each grid's item list in step with the
 * library records underneath it. Creating a grid through the IViewModelController interface stores
 * it by list type and hooks the collection events of its category model. Newly added
 * sub-categories are hooked in turn, and newly added records become item view models from
 * RecordListGridItemViewViewModelController. Each item goes into every grid whose
 * IRecordListDisplayer checks accept the record, and the record is then watched for property
 * changes. Changes to Removed, RemovalFailed, BeingRemoved or Selected rerun per-list rules that
 * add or remove its item, with grid list edits made inside DispatchWpf callbacks.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;

using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Resources;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
    class RecordListGridViewViewModelController : IDisposable, IServiceProvider, IViewModelController
    {
        private bool disposed = false;
        /// <summary>
        /// Child container chained to the parent provider; lookups that find nothing registered
        /// here fall through to the parent.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// Keyed only by list type, so a second create for the same type but a different category
        /// model returns the existing grid and the new category is ignored.
        /// </summary>
        private Dictionary<RecordListTypes, RecordListGridViewViewModel> viewModels;

        /// <summary>
        /// Category models whose two collections already carry this controller's handlers; checking
        /// here keeps a model shared by several grids from being subscribed twice.
        /// </summary>
        private List<LibraryCategoryModel> registeredLibraryCategoryModels;
        /// <summary>
        /// Records already subscribed for PropertyChanged, so one record shown in several grids
        /// still triggers a single update pass per change.
        /// </summary>
        private List<LibraryRecordModel> registeredLibraryRecordModels;

        /// <summary>
        /// Passed as object to the IViewModelController methods and cast directly, so any other
        /// argument type throws InvalidCastException; only RecordListType is used for lookup, the
        /// category model only at creation.
        /// </summary>
        public class Parameter
        {
            public RecordListTypes RecordListType { get; set; }
            public LibraryCategoryModel LibraryCategoryModel { get; set; }
        }

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases only the service container, once, and swallows any exception from it; the
        /// finalizer takes the same path with disposing false.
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

        #endregion //IDisposable Members

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            return null;
        }

        #endregion //IServiceProvider Mehtods

        #region IViewModelController Members

        /// <summary>
        /// Returns the stored grid for the list type if present; otherwise builds, stores and
        /// subscribes a new one, so repeated calls with one list type yield the same instance.
        /// </summary>
        ViewModelBase IViewModelController.CreateViewModel(Object parameter)
        {
            Parameter para = (Parameter)parameter;
            RecordListGridViewViewModel viewModel = GetViewModel(para);

            if (viewModel == null)
            {
                viewModel = CreateViewModel(para);
                RegisterViewModel(para, viewModel);
            }
            return viewModel;
        }

        ViewModelBase IViewModelController.GetViewModel(Object parameter)
        {
            Parameter para = (Parameter)parameter;
            return GetViewModel(para);
        }

        /// <summary>
        /// Drops the grid from the dictionary only; subscriptions made when it was registered stay
        /// attached, and a later create builds a fresh grid.
        /// </summary>
        void IViewModelController.RemoveViewModel(Object parameter)
        {
            Parameter para = (Parameter)parameter;
            RecordListGridViewViewModel viewModel = GetViewModel(para);

            if (viewModel != null)
            {
                UnregisterViewModel(para);
            }
        }

        #endregion //IViewModelController Members

        #region Public

        public RecordListGridViewViewModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.viewModels = new Dictionary<RecordListTypes, RecordListGridViewViewModel>();
            this.registeredLibraryCategoryModels = new List<LibraryCategoryModel>();
            this.registeredLibraryRecordModels = new List<LibraryRecordModel>();
        }

        ~RecordListGridViewViewModelController()
        {
            Dispose(false);
        }

        #endregion //Public

        #region Private

        /// <summary>
        /// Column headers come from the localized TextStrings; the Removed list hides its status
        /// column with Hidden, which still reserves its layout space, while every other list shows
        /// it. No record items are added here; they arrive later through the category's record
        /// collection events.
        /// </summary>
        private RecordListGridViewViewModel CreateViewModel(Parameter para)
        {
            RecordListTypes recordListType = para.RecordListType;
            LibraryCategoryModel libraryCategoryModel = para.LibraryCategoryModel;

            string selectionColumnHeader = TextStrings.SelectionColumnHeader;
            string titleColumnHeader = TextStrings.TitleColumnHeader;
            string statusColumnHeader = TextStrings.StatusColumnHeader;
            string displaySizeColumnHeader = TextStrings.DisplaySizeColumnHeader;
            Visibility statusColumnVisibility = Visibility.Visible;
            if (recordListType == RecordListTypes.Removed)
            {
                statusColumnVisibility =Visibility.Hidden;
            }
            
            RecordListGridViewViewModel viewModel = new RecordListGridViewViewModel()
            {
                DisplaySizeColumnHeader = displaySizeColumnHeader,
                LibraryCategoryModel = libraryCategoryModel,
                RecordListType = recordListType,
                SelectionColumnHeader = selectionColumnHeader,
                StatusColumnHeader = statusColumnHeader,
                StatusColumnVisibility = statusColumnVisibility,
                TitleColumnHeader = titleColumnHeader,
            };
            
            return viewModel;
        }

        private RecordListGridViewViewModel GetViewModel(Parameter para)
        {
            // Returns null rather than throwing when no grid exists for the list type.
            if (viewModels.ContainsKey(para.RecordListType))
            {
                return viewModels[para.RecordListType];
            }
            return null;
        }

        /// <summary>
        /// Dictionary.Add throws ArgumentException for an already stored list type; the create path
        /// calls this only after the lookup returned null.
        /// </summary>
        private void RegisterViewModel(Parameter para, RecordListGridViewViewModel viewModel)
        {
            viewModels.Add(para.RecordListType, viewModel);
            LibraryCategoryModel libraryCategoryModel = viewModel.LibraryCategoryModel;
            RegisterLibraryCategoryModel(libraryCategoryModel);
        }

        private void UnregisterViewModel(Parameter para)
        {
            viewModels.Remove(para.RecordListType);
        }

        #region Private: Register, Unregister 

        /// <summary>
        /// Hooks both collections of the category, so added sub-categories are registered
        /// recursively and added records flow into the grids. Returns true only when this call
        /// subscribed; List.Contains uses the model's Equals for the duplicate check.
        /// </summary>
        private bool RegisterLibraryCategoryModel(LibraryCategoryModel libraryCategoryModel)
        {
            bool yes = false;
            if (!registeredLibraryCategoryModels.Contains(libraryCategoryModel))
            {
                libraryCategoryModel.LibraryCategoryModels.CollectionChanged += new NotifyCollectionChangedEventHandler(LibraryCategoryModels_CollectionChanged);
                libraryCategoryModel.LibraryRecordModels.CollectionChanged += new NotifyCollectionChangedEventHandler(LibraryRecordModels_CollectionChanged);
                registeredLibraryCategoryModels.Add(libraryCategoryModel);
                yes = true;
            }
            return yes;
        }

        /// <summary>
        /// Subscribes a record at most once and returns true only when this call did so.
        /// </summary>
        private bool RegisterLibraryRecordModel(LibraryRecordModel libraryRecordModel)
        {
            bool yes = false;
            if (!registeredLibraryRecordModels.Contains(libraryRecordModel))
            {
                libraryRecordModel.PropertyChanged += new PropertyChangedEventHandler(libraryRecordModel_PropertyChanged);
                registeredLibraryRecordModels.Add(libraryRecordModel);
                yes = true;
            }
            return yes;
        }

        /// <summary>
        /// Leaves a record that is not tracked untouched; a tracked one is dropped from the list
        /// and its handler detached.
        /// </summary>
        private void UnregisterLibraryRecordModel(LibraryRecordModel libraryRecordModel)
        {
            if (registeredLibraryRecordModels.Contains(libraryRecordModel))
            {
                registeredLibraryRecordModels.Remove(libraryRecordModel);
                libraryRecordModel.PropertyChanged -= new PropertyChangedEventHandler(libraryRecordModel_PropertyChanged);
            }
        }

        #endregion //Private: Register, Unregister 
        
        #region Private: Add, Remove List Items

        /// <summary>
        /// For each new record and each grid, the displayer must report it both visible and enabled
        /// for that list type. The All list additionally needs the record to be BeingRemoved or
        /// checkable, where a null from IsCheckable counts as not checkable; other lists need
        /// nothing more. Example: a record visible and enabled everywhere, with IsCheckable null
        /// and BeingRemoved false, is skipped for All but added to each other grid.
        /// </summary>
        private void AddLibraryRecordModels(List<LibraryRecordModel> libraryRecordModels)
        {
            IViewModelController viewModelCtrl = this.GetService<RecordListGridItemViewViewModelController>();
            IRecordListDisplayer recordListDisplayer = this.GetService<IRecordListDisplayer>();

            foreach (LibraryRecordModel libraryRecordModel in libraryRecordModels)
            {
                foreach (KeyValuePair<RecordListTypes, RecordListGridViewViewModel> viewModelEntry in this.viewModels)
                {                    
                    RecordListTypes recordListType = viewModelEntry.Key;
                    RecordListGridViewViewModel viewModel = viewModelEntry.Value;                    

                    if (recordListDisplayer.IsVisible(recordListType, libraryRecordModel) && recordListDisplayer.IsEnabled(recordListType, libraryRecordModel))
                    {
                        bool? checkable = recordListDisplayer.IsCheckable(recordListType, libraryRecordModel);
                        if (recordListType != RecordListTypes.All || libraryRecordModel.BeingRemoved || (checkable != null && checkable.Value))
                        {
                            RecordListGridItemViewViewModel recordListGridItemViewViewModel = 
                                (RecordListGridItemViewViewModel)viewModelCtrl.CreateViewModel(
                                new RecordListGridItemViewViewModelController.Parameter()
                                {
                                    LibraryRecordModel = libraryRecordModel,
                                    RecordListType = recordListType,
                                });

                            // Guards against the same item being listed twice when the controller
                            // hands back an item already in this grid.
                            if (!viewModel.RecordListGridItemViewViewModels.Contains(recordListGridItemViewViewModel))
                            {
                                viewModel.RecordListGridItemViewViewModels.Add(recordListGridItemViewViewModel);
                            }
                            // Subscription happens only after a record lands in at least one grid,
                            // so records accepted by no grid here are never watched for later
                            // property changes.
                            RegisterLibraryRecordModel(libraryRecordModel);
                        }                        
                    }
                    
                }
            }
        }

        /// <summary>
        /// Each added sub-category gets its own collections hooked, so additions deeper in the tree
        /// are followed too; records already inside it at this moment are not added.
        /// </summary>
        private void AddLibraryCategoryModels(System.Collections.IList items)
        {
            foreach (LibraryCategoryModel libraryCategoryModel in items.Cast<LibraryCategoryModel>())
            {
                RegisterLibraryCategoryModel(libraryCategoryModel);
            }
        }     

        /// <summary>
        /// ToList forces the cast on the event's thread and gives the dispatched callback its own
        /// snapshot instead of the event args' IList.
        /// </summary>
        private void AddLibraryRecordModels(System.Collections.IList items)
        {
            List<LibraryRecordModel> libraryRecordModels = items.Cast<LibraryRecordModel>().ToList();
            UiInvokeExtensioncs.DispatchWpf(() =>
            {
                AddLibraryRecordModels(libraryRecordModels);
            });
        }
        #endregion //Private: Add, Remove List Items

        #region Private: NotifyCollectionChangedEventHandler

        /// <summary>
        /// Only Add is handled; Remove, Replace, Move and Reset leave subscriptions as they were.
        /// </summary>
        private void LibraryCategoryModels_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    AddLibraryCategoryModels(e.NewItems);
                    break;    
            }
        }     

        /// <summary>
        /// Only Add is handled, so records taken out of a category keep their items in the grids.
        /// </summary>
        private void LibraryRecordModels_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    AddLibraryRecordModels(e.NewItems);
                    break;       
            } 
        }

        #endregion //Private: NotifyCollectionChangedEventHandler

        #region Private: LibraryRecordModel.PropertyChanged Update

        /// <summary>
        /// Re-evaluates one record against every grid: All needs visible, enabled and not Removed;
        /// Pending needs visible and not Removed; any other list type needs only visible. Example:
        /// when a record becomes Removed while still visible, its item leaves All and Pending and
        /// is placed in any other list where the displayer reports it visible.
        /// </summary>
        private void UpdateRecordListGridItemViewModels(LibraryRecordModel libraryRecordModel)
        {
            IRecordListDisplayer recordListDisplayer = this.GetService<IRecordListDisplayer>();
            IViewModelController recordListGridItemViewViewModelCtrl = this.GetService<RecordListGridItemViewViewModelController>();
                        
            foreach (KeyValuePair<RecordListTypes, RecordListGridViewViewModel> viewModelEntry in this.viewModels)
            {
                bool add = false;

                RecordListTypes recordListType = viewModelEntry.Key;
                RecordListGridViewViewModel viewModel = viewModelEntry.Value;                
                bool visible = recordListDisplayer.IsVisible(recordListType, libraryRecordModel);

                if (recordListType == RecordListTypes.All)
                {
                    if (visible && recordListDisplayer.IsEnabled(recordListType, libraryRecordModel) && !libraryRecordModel.Removed)
                    {
                        add = true;
                    }
                }
                else if (recordListType == RecordListTypes.Pending)
                {
                    if (!libraryRecordModel.Removed)
                    {
                        if (visible)
                        {
                            add = true;
                        }
                    }
                }
                else
                {
                    if (visible)
                    {
                        add = true;
                    }
                }


                if (add)
                {
                    // The lookup runs on the calling thread; creating a missing item happens
                    // inside the dispatched callback, which reassigns the captured local before
                    // the add.
                    RecordListGridItemViewViewModel recordListGridItemViewViewModel =
                    (RecordListGridItemViewViewModel)recordListGridItemViewViewModelCtrl.GetViewModel(
                                new RecordListGridItemViewViewModelController.Parameter()
                                {
                                    LibraryRecordModel = libraryRecordModel,
                                    RecordListType = recordListType,
                                });
                    UiInvokeExtensioncs.DispatchWpf(() =>
                    {
                        if (recordListGridItemViewViewModel == null) //If not exist, then create
                        {
                            recordListGridItemViewViewModel = (RecordListGridItemViewViewModel)recordListGridItemViewViewModelCtrl.CreateViewModel(
                                new RecordListGridItemViewViewModelController.Parameter()
                            {
                                LibraryRecordModel = libraryRecordModel,
                                RecordListType = recordListType,
                            });
                            
                        }

                        // Prevents a duplicate when the same change is reported more than once.
                        if (!viewModel.RecordListGridItemViewViewModels.Contains(recordListGridItemViewViewModel))
                        {
                            viewModel.RecordListGridItemViewViewModels.Add(recordListGridItemViewViewModel);
                        }
                    });

                    
                }
                else
                {
                    // Only an existing item can be removed; when the item controller has none for
                    // this record and list type, nothing is dispatched.
                    RecordListGridItemViewViewModel recordListGridItemViewViewModel =
                        (RecordListGridItemViewViewModel)recordListGridItemViewViewModelCtrl.GetViewModel(
                            new RecordListGridItemViewViewModelController.Parameter()
                            {
                                LibraryRecordModel = libraryRecordModel,
                                RecordListType = recordListType,
                            });

                    if (recordListGridItemViewViewModel != null)
                    {
                        UiInvokeExtensioncs.DispatchWpf(() =>
                        {
                            if (viewModel.RecordListGridItemViewViewModels.Contains(recordListGridItemViewViewModel))
                            {
                                viewModel.RecordListGridItemViewViewModels.Remove(recordListGridItemViewViewModel);
                            }
                                
                        });
                    }
                }                
            }
        }

        /// <summary>
        /// A Removed notification whose flag reads false leaves the grids as they are.
        /// </summary>
        private void UpdateAfterLibraryRecordModelRemoved(LibraryRecordModel libraryRecordModel)
        {
            if (!libraryRecordModel.Removed)
            {
                return; //Should not happen
            }
            UpdateRecordListGridItemViewModels(libraryRecordModel);
        }

        /// <summary>
        /// A RemovalFailed notification whose flag reads false leaves the grids as they are.
        /// </summary>
        private void UpdateAfterLibraryRecordModelRemovalFailed(LibraryRecordModel libraryRecordModel)
        {
            if (!libraryRecordModel.RemovalFailed)
            {
                return; //Should not happen
            }
            UpdateRecordListGridItemViewModels(libraryRecordModel);
        }

        /// <summary>
        /// Runs whichever way BeingRemoved changed, since the per-list rules read the current state
        /// themselves.
        /// </summary>
        private void UpdateAfterLibraryRecordModelBeingRemoved(LibraryRecordModel libraryRecordModel)
        {
            UpdateRecordListGridItemViewModels(libraryRecordModel);            
        }

        /// <summary>
        /// Runs on selection and deselection alike; the displayer's answers decide the item's
        /// placement.
        /// </summary>
        private void UpdateAfterLibraryRecordModelSelected(LibraryRecordModel libraryRecordModel)
        {
            UpdateRecordListGridItemViewModels(libraryRecordModel);
        }

        #endregion //Private: LibraryRecordModel.PropertyChanged Update

        #region Private: LibraryRecordModel.PropertyChanged

        /// <summary>
        /// Property names are matched as literal strings, so other changes are ignored; the sender
        /// must be a LibraryRecordModel or the cast throws.
        /// </summary>
        private void libraryRecordModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            LibraryRecordModel libraryRecordModel = (LibraryRecordModel)sender;
            switch (e.PropertyName)
            {
                case "Removed":
                    UpdateAfterLibraryRecordModelRemoved(libraryRecordModel);
                    break;
                case "RemovalFailed":
                    UpdateAfterLibraryRecordModelRemovalFailed(libraryRecordModel);
                    break;
                case "BeingRemoved":
                    UpdateAfterLibraryRecordModelBeingRemoved(libraryRecordModel);
                    break;
                case "Selected":
                    UpdateAfterLibraryRecordModelSelected(libraryRecordModel);
                    break;
            }
            
        }
        
        #endregion //Private: LibraryRecordModel.LibraryRecordModelPropertyChanged

        #endregion //Private

    }
}
