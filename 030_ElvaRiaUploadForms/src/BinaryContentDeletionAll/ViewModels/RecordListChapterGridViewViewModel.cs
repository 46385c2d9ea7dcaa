/*
 * Backs a grid of chapter rows for one library record in one record list. An observable list of
 * row view models is wrapped in a CollectionViewSource whose filter asks the IRecordListDisplayer
 * service whether each row's chapter model is visible for this grid's RecordListType.
 * RefreshViewSafe and RefreshViewSafe_Solution_01 re-run that filter and then cycle the selection
 * of the matching record row in the parent record list grid. That row is looked up through two
 * view-model controllers keyed by this grid's RecordListType and LibraryRecordModel. Every view
 * and selection change is queued through UiInvokeExtensioncs.DispatchWpf, and the last queued step
 * in each branch reselects that record row.
 */
#region

using System.Collections.ObjectModel;
using System.Threading;
using System.Windows.Data;

using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Controllers;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers;

#endregion

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    internal class RecordListChapterGridViewViewModel : ViewModelBase
    {
        private string titleColumnHeader;
        private string statusColumnHeader;
        /// <summary>
        /// Tracks the selected chapter row and raises a change only for a different object. The
        /// refresh methods below change the parent grid's selected record row, not this property.
        /// </summary>
        private RecordListChapterGridItemViewViewModel selectedRecordListChapterGridItemViewViewModel;
        private ObservableCollection<RecordListChapterGridItemViewViewModel> recordListChapterGridItemViewViewModels;
        private CollectionViewSource recordListChapterGridItemViewViewModelCollectionViewSource;
        private RecordListTypes recordListType;
        private LibraryRecordModel libraryRecordModel;

        public string TitleColumnHeader
        {
            get
            {
                return titleColumnHeader;
            }
            set
            {
                if (titleColumnHeader != value)
                {
                    titleColumnHeader = value;
                    OnPropertyChanged("TitleColumnHeader");
                }
            }
        }

        public string StatusColumnHeader
        {
            get
            {
                return statusColumnHeader;
            }
            set
            {
                if (statusColumnHeader != value)
                {
                    statusColumnHeader = value;
                    OnPropertyChanged("StatusColumnHeader");
                }
            }
        }

        public RecordListChapterGridItemViewViewModel SelectedRecordListChapterGridItemViewViewModel
        {
            get
            {
                return selectedRecordListChapterGridItemViewViewModel;
            }
            set
            {
                if (!ReferenceEquals(selectedRecordListChapterGridItemViewViewModel, value))
                {
                    selectedRecordListChapterGridItemViewViewModel = value;
                    OnPropertyChanged("SelectedRecordListChapterGridItemViewViewModel");
                }
            }
        }

        public ObservableCollection<RecordListChapterGridItemViewViewModel> RecordListChapterGridItemViewViewModels
        {
            get
            {
                return recordListChapterGridItemViewViewModels;
            }
            set
            {
                if (!ReferenceEquals(recordListChapterGridItemViewViewModels, value))
                {
                    recordListChapterGridItemViewViewModels = value;
                    OnPropertyChanged("RecordListChapterGridItemViewViewModels");
                }
            }
        }

        public CollectionViewSource RecordListChapterGridItemViewViewModelCollectionViewSource
        {
            get
            {
                return recordListChapterGridItemViewViewModelCollectionViewSource;
            }
            set
            {
                if (!ReferenceEquals(recordListChapterGridItemViewViewModelCollectionViewSource, value))
                {
                    recordListChapterGridItemViewViewModelCollectionViewSource = value;
                    OnPropertyChanged("RecordListChapterGridItemViewViewModelCollectionViewSource");
                }
            }
        }

        public RecordListTypes RecordListType
        {
            get
            {
                return recordListType;
            }
            set
            {
                if (recordListType != value)
                {
                    recordListType = value;
                    OnPropertyChanged("RecordListType");
                }
            }
        }

        public LibraryRecordModel LibraryRecordModel
        {
            get
            {
                return libraryRecordModel;
            }
            set
            {
                if (!ReferenceEquals(libraryRecordModel, value))
                {
                    libraryRecordModel = value;
                    OnPropertyChanged("LibraryRecordModel");
                }
            }
        }

        /// <summary>
        /// No sort is added here, so rows keep the order of the source collection after filtering.
        /// </summary>
        public RecordListChapterGridViewViewModel()
        {
            recordListChapterGridItemViewViewModels = new ObservableCollection<RecordListChapterGridItemViewViewModel>();

            recordListChapterGridItemViewViewModelCollectionViewSource = new CollectionViewSource
                                                                             {
                                                                                 Source = recordListChapterGridItemViewViewModels
                                                                             };
            // The filter runs when the view is built, when it is refreshed, and when a row is
            // added. Changing RecordListType or a row's chapter model does not re-run it until
            // View.Refresh is called, which is what the refresh methods do.
            recordListChapterGridItemViewViewModelCollectionViewSource.Filter += recordListChapterGridItemViewViewModelCollectionViewSource_Filter;
        }
        
        /// <summary>
        /// Looks up the parent record list grid view model and the record row for this grid's
        /// LibraryRecordModel, then re-filters the chapter rows and cycles that record row's
        /// selection. If the record row is already selected, the queue is deselect, refresh,
        /// reselect. Otherwise it is refresh, select, deselect, reselect. In both cases the
        /// selection passes through null before it is set back to the record row.
        /// </summary>
        public void RefreshViewSafe()
        {
            // Both controllers are resolved from the service provider on each call.
            var recordListGridViewViewModelController = BasicServiceProvider.Services.GetService<RecordListGridViewViewModelController>();
            var recordListGridItemViewViewModelController = BasicServiceProvider.Services.GetService<RecordListGridItemViewViewModelController>();

            // GetViewModel is reached through the IViewModelController interface, and its result
            // is cast through object to the concrete type. If a controller returned another type,
            // the cast would throw InvalidCastException at runtime. The parameter carries only
            // RecordListType, so the grid fetched is the one for this list type.
            var recordListGridViewViewModel = (RecordListGridViewViewModel) (object) ((IViewModelController)recordListGridViewViewModelController).GetViewModel(new RecordListGridViewViewModelController.Parameter
                                                                                                                                             {
                                                                                                                                                 RecordListType = recordListType
                                                                                                                                             });
            // This parameter pairs this grid's LibraryRecordModel with its RecordListType, so the
            // row fetched is the record row this chapter grid belongs to, in the same list. The
            // ReferenceEquals test below can only match if the controller hands back the very
            // object that is currently selected.
            var recordListGridItemViewViewModel = (RecordListGridItemViewViewModel) (object) ((IViewModelController)recordListGridItemViewViewModelController).GetViewModel(new RecordListGridItemViewViewModelController.Parameter
                                                                                                                                                       {
                                                                                                                                                           LibraryRecordModel = libraryRecordModel,
                                                                                                                                                           RecordListType = recordListType
                                                                                                                                                       });

            // Identity, not equality, decides the branch: the first case runs only when the parent
            // grid's current selection is the exact object the controller returned. The selection
            // is read on the calling thread before anything is queued.
            if (ReferenceEquals(recordListGridViewViewModel.SelectedRecordListGridItemViewViewModel, recordListGridItemViewViewModel))
            {
                // Deselect Selected Item
                UiInvokeExtensioncs.DispatchWpf(() => { recordListGridViewViewModel.SelectedRecordListGridItemViewViewModel = null; });

                // RefreshViewSafe
                UiInvokeExtensioncs.DispatchWpf(() => { RecordListChapterGridItemViewViewModelCollectionViewSource.View.Refresh(); });

                // Reselect Selected Item
                UiInvokeExtensioncs.DispatchWpf(() => { recordListGridViewViewModel.SelectedRecordListGridItemViewViewModel = recordListGridItemViewViewModel; });

                // Returning here stops the second sequence from also running. Without it, the
                // record row would be selected and deselected once more.
                return;
            }

            // RefreshViewSafe
            UiInvokeExtensioncs.DispatchWpf(() => { RecordListChapterGridItemViewViewModelCollectionViewSource.View.Refresh(); });

            // Select Item
            UiInvokeExtensioncs.DispatchWpf(() => { recordListGridViewViewModel.SelectedRecordListGridItemViewViewModel = recordListGridItemViewViewModel; });

            // Deselect Selected Item
            UiInvokeExtensioncs.DispatchWpf(() => { recordListGridViewViewModel.SelectedRecordListGridItemViewViewModel = null; });

            // Reselect Selected Item
            UiInvokeExtensioncs.DispatchWpf(() => { recordListGridViewViewModel.SelectedRecordListGridItemViewViewModel = recordListGridItemViewViewModel; });
        }

        /// <summary>
        /// Does the same lookups and runs the same two sequences as RefreshViewSafe, but the check
        /// and the dispatches run on a thread-pool worker. In the not-selected sequence the worker
        /// also waits 100 milliseconds between steps. The method returns as soon as the work item
        /// is queued, so the refresh and selection changes happen after the caller has moved on.
        /// </summary>
        public void RefreshViewSafe_Solution_01()
        {
            var recordListGridViewViewModelController = BasicServiceProvider.Services.GetService<RecordListGridViewViewModelController>();
            var recordListGridItemViewViewModelController = BasicServiceProvider.Services.GetService<RecordListGridItemViewViewModelController>();

            var recordListGridViewViewModel = (RecordListGridViewViewModel) (object) ((IViewModelController)recordListGridViewViewModelController).GetViewModel(new RecordListGridViewViewModelController.Parameter
                                                                                                                                             {
                                                                                                                                                 RecordListType = recordListType
                                                                                                                                             });
            var recordListGridItemViewViewModel = (RecordListGridItemViewViewModel) (object) ((IViewModelController)recordListGridItemViewViewModelController).GetViewModel(new RecordListGridItemViewViewModelController.Parameter
                                                                                                                                                       {
                                                                                                                                                           LibraryRecordModel = libraryRecordModel,
                                                                                                                                                           RecordListType = recordListType
                                                                                                                                                       });

            // The lambda captures the two looked-up view models and this instance.
            // RecordListChapterGridItemViewViewModelCollectionViewSource is read when each
            // dispatched action runs, not when the work item is queued.
            ThreadPool.QueueUserWorkItem(state =>
                                         {
                                             // The selection is read on the worker thread, outside
                                             // any dispatch, so it reflects its value at the
                                             // moment the worker runs.
                                             if (ReferenceEquals(recordListGridViewViewModel.SelectedRecordListGridItemViewViewModel, recordListGridItemViewViewModel))
                                             {
                                                 // Deselect Selected Item
                                                 UiInvokeExtensioncs.DispatchWpf(() => { recordListGridViewViewModel.SelectedRecordListGridItemViewViewModel = null; });

                                                 // RefreshViewSafe
                                                 UiInvokeExtensioncs.DispatchWpf(() => { RecordListChapterGridItemViewViewModelCollectionViewSource.View.Refresh(); });

                                                 // Reselect Selected Item
                                                 UiInvokeExtensioncs.DispatchWpf(() => { recordListGridViewViewModel.SelectedRecordListGridItemViewViewModel = recordListGridItemViewViewModel; });

                                                 return;
                                             }                                             

                                             // RefreshViewSafe
                                             UiInvokeExtensioncs.DispatchWpf(() => { RecordListChapterGridItemViewViewModelCollectionViewSource.View.Refresh(); });

                                             // Each sleep blocks only the worker thread, so the UI
                                             // thread stays free in the meantime. The three sleeps
                                             // add about 300 milliseconds to this sequence.
                                             // Whether a step has already run before the next one
                                             // is dispatched depends on DispatchWpf, not on the
                                             // sleep.
                                             Thread.Sleep(100);

                                             // Select Item
                                             UiInvokeExtensioncs.DispatchWpf(() => { recordListGridViewViewModel.SelectedRecordListGridItemViewViewModel = recordListGridItemViewViewModel; });

                                             Thread.Sleep(100);

                                             // Deselect Selected Item
                                             UiInvokeExtensioncs.DispatchWpf(() => { recordListGridViewViewModel.SelectedRecordListGridItemViewViewModel = null; });

                                             Thread.Sleep(100);

                                             // Reselect Selected Item
                                             UiInvokeExtensioncs.DispatchWpf(() => { recordListGridViewViewModel.SelectedRecordListGridItemViewViewModel = recordListGridItemViewViewModel; });
                                         });
        }

        /// <summary>
        /// Keeps a chapter row when the displayer reports its LibraryChapterModel visible for this
        /// grid's RecordListType, and drops it otherwise. Worked case: in a grid whose
        /// RecordListType is Removed, a row passes only if IsVisible(Removed, row's chapter model)
        /// returns true.
        /// </summary>
        private void recordListChapterGridItemViewViewModelCollectionViewSource_Filter(object sender,
                                                                                       FilterEventArgs e)
        {
            // Read from the field at filter time, so a refresh after RecordListType changes
            // re-filters every row with the new value.
            var recordListType = this.recordListType;
            // There is one service lookup per filtered row, so refreshing a grid of 20 rows makes
            // 20 lookups.
            var recordListDisplayer = BasicServiceProvider.Services.GetService<IRecordListDisplayer>();

            // The source collection is typed, so this cast holds for every row it supplies. The
            // chapter model is passed on as is, even if it was never set.
            var item = (RecordListChapterGridItemViewViewModel) e.Item;
            if (recordListDisplayer.IsVisible(recordListType, item.LibraryChapterModel))
            {
                e.Accepted = true;
                return;
            }
            e.Accepted = false;
        }
    }
}
