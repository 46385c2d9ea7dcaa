/*
 * Backs the record list grid. It owns the ObservableCollection of row view models and wraps it in
 * a CollectionViewSource sorted by ApproximateSize, largest first. It also carries the column
 * headers, the status column's visibility, the selected row and the list type. The constructor
 * wires the collection into the view source and adds the sort once; RefreshViewSafe later clears
 * and re-adds that sort through UiInvokeExtensioncs.DispatchWpf so rows are ordered again after
 * sizes change. Setters call OnPropertyChanged only on a real change, except LibraryCategoryModel,
 * which stores its value without notifying.
 */
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Commands;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using ElvaRia.Upload.Forms.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    internal class RecordListGridViewViewModel : ViewModelBase
    {
        private RecordListTypes recordListType;
        private string selectionColumnHeader;
        private string titleColumnHeader;
        private string statusColumnHeader;
        /// <summary>
        /// Starts as Visible, the enum's default, because the constructor does not set it.
        /// </summary>
        private Visibility statusColumnVisibility;
        private string displaySizeColumnHeader;
        private RecordListGridItemViewViewModel selectedRecordListGridItemViewViewModel;
        /// <summary>
        /// The sorted view reads the instance given to the view source's Source in the constructor.
        /// Rows added to or removed from that instance are what the sorted view reflects.
        /// </summary>
        private ObservableCollection<RecordListGridItemViewViewModel> recordListGridItemViewViewModels;
        private System.Windows.Data.CollectionViewSource recordListGridItemViewViewModelCollectionViewSource;
        private ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models.LibraryCategoryModel libraryCategoryModel;

        public RecordListTypes RecordListType 
        {
            get { return this.recordListType; }
            set
            {
                if (this.recordListType != value)
                {
                    this.recordListType = value;

                    this.OnPropertyChanged("RecordListType");
                }
            }
        }

        public string SelectionColumnHeader 
        {
            get { return this.selectionColumnHeader; }
            set 
            {
                if (this.selectionColumnHeader != value)
                {
                    this.selectionColumnHeader = value;

                    this.OnPropertyChanged("SelectionColumnHeader");
                }
            }
        }

        public string TitleColumnHeader
        {
            get { return this.titleColumnHeader; }
            set 
            {
                if (this.titleColumnHeader != value)
                {
                    this.titleColumnHeader = value;

                    this.OnPropertyChanged("TitleColumnHeader");
                }
            }
        }

        public string StatusColumnHeader
        {
            get { return this.statusColumnHeader; }
            set
            {
                if (this.statusColumnHeader != value)
                {
                    this.statusColumnHeader = value;

                    this.OnPropertyChanged("StatusColumnHeader");
                }
            }
        }

        public Visibility StatusColumnVisibility
        {
            get { return this.statusColumnVisibility; }
            set
            {
                if (this.statusColumnVisibility != value)
                {
                    this.statusColumnVisibility = value;

                    this.OnPropertyChanged("StatusColumnVisibility");
                }
            }
        }      

        public string DisplaySizeColumnHeader
        {
            get { return this.displaySizeColumnHeader; }
            set
            {
                if (this.displaySizeColumnHeader != value)
                {
                    this.displaySizeColumnHeader = value;

                    this.OnPropertyChanged("DisplaySizeColumnHeader");
                }
            }
        }
        
        public RecordListGridItemViewViewModel SelectedRecordListGridItemViewViewModel
        {
            get { return this.selectedRecordListGridItemViewViewModel; }
            set
            {
                if (this.selectedRecordListGridItemViewViewModel != value)
                {
                    this.selectedRecordListGridItemViewViewModel = value;

                    this.OnPropertyChanged("SelectedRecordListGridItemViewViewModel");
                }
            }
        }

        public ObservableCollection<RecordListGridItemViewViewModel> RecordListGridItemViewViewModels
        {
            get { return this.recordListGridItemViewViewModels; }
            // Assigning a new collection here does not reassign the view source's Source, which
            // keeps pointing at the collection it was given.
            set
            {
                if (this.recordListGridItemViewViewModels != value)
                {
                    this.recordListGridItemViewViewModels = value;

                    this.OnPropertyChanged("RecordListGridItemViewViewModels");
                }
            }
        }

        public System.Windows.Data.CollectionViewSource RecordListGridItemViewViewModelCollectionViewSource 
        {
            get { return this.recordListGridItemViewViewModelCollectionViewSource; }
            set
            {
                // A view source assigned here does not get AddSortDescriptions applied, so it
                // keeps whatever sort descriptions it already has.
                if (this.recordListGridItemViewViewModelCollectionViewSource != value)
                {
                    this.recordListGridItemViewViewModelCollectionViewSource = value;

                    this.OnPropertyChanged("RecordListGridItemViewViewModelCollectionViewSource");
                }
            }
        }

        public ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models.LibraryCategoryModel LibraryCategoryModel
        {
            get { return this.libraryCategoryModel; }
            set
            {
                if (this.libraryCategoryModel != value)
                {
                    this.libraryCategoryModel = value;
                }
            }
        }

        public RecordListGridViewViewModel()
        {
            // Order matters here: the collection must exist before it is set as Source, and the
            // sort is added afterwards, so the view is ordered by size from the start.
            this.recordListGridItemViewViewModels = new ObservableCollection<RecordListGridItemViewViewModel>();

            this.recordListGridItemViewViewModelCollectionViewSource = new System.Windows.Data.CollectionViewSource();
            this.recordListGridItemViewViewModelCollectionViewSource.Source = this.recordListGridItemViewViewModels;

            this.AddSortDescriptions(this.recordListGridItemViewViewModelCollectionViewSource);
        }       

        /// <summary>
        /// Clearing and re-adding a sort description makes the view sort its rows again, picking up
        /// ApproximateSize values changed since the last sort; a plain property change does not do
        /// this. Clear comes first so the list never holds copies: called twice without it,
        /// SortDescriptions would hold 2 identical entries, then 3. Each step is passed to
        /// DispatchWpf as its own delegate.
        /// </summary>
        public void RefreshViewSafe()
        {
            UiInvokeExtensioncs.DispatchWpf(() =>
            {
                this.recordListGridItemViewViewModelCollectionViewSource.SortDescriptions.Clear();
            });

            UiInvokeExtensioncs.DispatchWpf(() =>
            {
                this.AddSortDescriptions(this.recordListGridItemViewViewModelCollectionViewSource);
            });
        }

        /// <summary>
        /// Sorts by property name, so the string must match
        /// RecordListGridItemViewViewModel.ApproximateSize. For rows sized 500, 2000 and 30, the
        /// view shows 2000, 500, 30.
        /// </summary>
        private void AddSortDescriptions(System.Windows.Data.CollectionViewSource collectionViewSource)
        {
            collectionViewSource.SortDescriptions.Add(new System.ComponentModel.SortDescription("ApproximateSize", System.ComponentModel.ListSortDirection.Descending));
        }
    }
}
