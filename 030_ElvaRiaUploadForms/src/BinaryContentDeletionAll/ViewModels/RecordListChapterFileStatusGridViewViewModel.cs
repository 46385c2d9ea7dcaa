/*
 * Backs a grid of chapter file status rows. An observable list of row view models is wrapped in a
 * CollectionViewSource that sorts by Title and filters each row through the IRecordListDisplayer
 * service. The filter decides visibility from this grid's RecordListType and the row's
 * LibraryChapterFileStatusModel, so a change to either takes effect only once the view is
 * refreshed. The column headers and LibraryChapterModel are plain change-notifying properties.
 */
#region

using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows.Data;

using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Controllers;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

#endregion

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    internal class RecordListChapterFileStatusGridViewViewModel : ViewModelBase
    {
        private string titleColumnHeader;
        private string statusColumnHeader;
        private ObservableCollection<RecordListChapterFileStatusGridItemViewViewModel> recordListChapterFileStatusGridItemViewViewModels;
        private CollectionViewSource recordListChapterFileStatusGridItemViewViewModelCollectionViewSource;
        private RecordListTypes recordListType;
        private LibraryChapterModel libraryChapterModel;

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

        public ObservableCollection<RecordListChapterFileStatusGridItemViewViewModel> RecordListChapterFileStatusGridItemViewViewModels
        {
            get
            {
                return recordListChapterFileStatusGridItemViewViewModels;
            }
            set
            {
                if (!ReferenceEquals(recordListChapterFileStatusGridItemViewViewModels, value))
                {
                    recordListChapterFileStatusGridItemViewViewModels = value;
                    OnPropertyChanged("RecordListChapterFileStatusGridItemViewViewModels");
                }
            }
        }

        public CollectionViewSource RecordListChapterFileStatusGridItemViewViewModelCollectionViewSource
        {
            get
            {
                return recordListChapterFileStatusGridItemViewViewModelCollectionViewSource;
            }
            set
            {
                if (!ReferenceEquals(recordListChapterFileStatusGridItemViewViewModelCollectionViewSource, value))
                {
                    recordListChapterFileStatusGridItemViewViewModelCollectionViewSource = value;
                    OnPropertyChanged("RecordListChapterFileStatusGridItemViewViewModelCollectionViewSource");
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

        public LibraryChapterModel LibraryChapterModel
        {
            get
            {
                return libraryChapterModel;
            }
            set
            {
                if (!ReferenceEquals(libraryChapterModel, value))
                {
                    libraryChapterModel = value;
                    OnPropertyChanged("LibraryChapterModel");
                }
            }
        }

        public RecordListChapterFileStatusGridViewViewModel()
        {
            // The collection is created before the CollectionViewSource so it can be passed as the
            // Source. Rows added to it later reach the view, subject to the filter and the sort.
            recordListChapterFileStatusGridItemViewViewModels = new ObservableCollection<RecordListChapterFileStatusGridItemViewViewModel>();

            recordListChapterFileStatusGridItemViewViewModelCollectionViewSource = new CollectionViewSource
                                                                                       {
                                                                                           Source = recordListChapterFileStatusGridItemViewViewModels
                                                                                       };
            // Rows are sorted by their Title property in ascending order. A row whose Title
            // changes after it is shown is moved only when the view is refreshed.
            recordListChapterFileStatusGridItemViewViewModelCollectionViewSource.SortDescriptions.Add(new SortDescription("Title", ListSortDirection.Ascending));
            // The Filter handler is called for each row when the view is built or refreshed, and
            // for each row added to the source collection.
            recordListChapterFileStatusGridItemViewViewModelCollectionViewSource.Filter += recordListChapterFileStatusGridItemViewViewModelCollectionViewSource_Filter;
        }

        /// <summary>
        /// Worked case: in a grid whose RecordListType is Failed, a row is kept only if
        /// IsVisible(Failed, row's model) returns true. The visibility rule itself lives in the
        /// IRecordListDisplayer implementation.
        /// </summary>
        private void recordListChapterFileStatusGridItemViewViewModelCollectionViewSource_Filter(object sender,
                                                                                                 FilterEventArgs e)
        {
            // The list type is read at filter time, so the same row can pass for one
            // RecordListType and be hidden once that value changes and the view is refreshed.
            var recordListType = this.recordListType;
            // The displayer is resolved from the service provider on every call, which means one
            // lookup per row per refresh.
            var recordListDisplayer = BasicServiceProvider.Services.GetService<IRecordListDisplayer>();

            // The cast holds for rows from the typed source collection.
            // LibraryChapterFileStatusModel is passed on as is, even if it was never set on the
            // row.
            var item = (RecordListChapterFileStatusGridItemViewViewModel) e.Item;
            if (recordListDisplayer.IsVisible(recordListType, item.LibraryChapterFileStatusModel))
            {
                e.Accepted = true;
                return;
            }
            e.Accepted = false;
        }
    }
}
