/*
 * Holds the main content area's state: the selected record list type and the collection of record
 * list view models to display. Each property raises PropertyChanged only when a different value is
 * assigned. The constructor starts with RecordListTypes.All and an empty collection, so bindings
 * never see a null list.
 */
using System.Collections.ObjectModel;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Controllers;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    internal class MainContentViewViewModel
        : ViewModelBase
    {
        private RecordListTypes selectedRecordListType;

        private ObservableCollection<RecordListViewViewModel> recordListViewViewModels;

        public RecordListTypes SelectedRecordListType
        {
            get
            {
                return this.selectedRecordListType;
            }

            set
            {
                if (this.selectedRecordListType != value)
                {
                    this.selectedRecordListType = value;
                    this.OnPropertyChanged("SelectedRecordListType");
                }
            }
        }

        public ObservableCollection<RecordListViewViewModel> RecordListViewViewModels
        {
            get
            {
                return this.recordListViewViewModels;
            }

            set
            {
                if (this.recordListViewViewModels != value)
                {
                    this.recordListViewViewModels = value;
                    this.OnPropertyChanged("RecordListViewViewModels");
                }
            }
        }

        public MainContentViewViewModel()
        {
            this.selectedRecordListType = RecordListTypes.All;
            // Adding or removing items raises CollectionChanged on this instance. Only assigning a
            // new collection through the setter raises the property notification.
            this.recordListViewViewModels = new ObservableCollection<RecordListViewViewModel>();
        }
    }
}
