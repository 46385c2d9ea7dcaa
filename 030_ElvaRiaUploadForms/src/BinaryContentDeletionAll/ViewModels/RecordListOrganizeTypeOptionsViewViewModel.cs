/*
 * Holds the choices for how the record list is organized. It keeps a list of options, each pairing
 * a display title with a RecordOrganizeTypes value, plus the currently selected option and the
 * list type it applies to. The option collection is created once in the constructor and has no
 * setter, so callers fill it in place and any binding keeps the same instance. Setters call
 * OnPropertyChanged with the property's name only when the value differs.
 */
using System.Collections.ObjectModel;
using System.Windows;
using ElvaRia.Upload.Forms.Views;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    internal class RecordListOrganizeTypeOptionsViewViewModel : ViewModelBase
    {
        private RecordListTypes recordListType;
        private RecordListOrganizeTypeOptionViewViewModel selectedRecordListOrganizeTypeOptionViewViewModel;
        private ObservableCollection<RecordListOrganizeTypeOptionViewViewModel> recordListOrganizeTypeOptionViewViewModels;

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

        /// <summary>
        /// The setter does not check that the value is one of
        /// RecordListOrganizeTypeOptionViewViewModels; null or an outside instance is stored as
        /// given.
        /// </summary>
        public RecordListOrganizeTypeOptionViewViewModel SelectedRecordListOrganizeTypeOptionViewViewModel
        {
            get { return this.selectedRecordListOrganizeTypeOptionViewViewModel; }
            set
            {
                if (this.selectedRecordListOrganizeTypeOptionViewViewModel != value)
                {
                    this.selectedRecordListOrganizeTypeOptionViewViewModel = value;

                    this.OnPropertyChanged("SelectedRecordListOrganizeTypeOptionViewViewModel");
                }
            }
        }

        public ObservableCollection<RecordListOrganizeTypeOptionViewViewModel> RecordListOrganizeTypeOptionViewViewModels
        {
            get { return this.recordListOrganizeTypeOptionViewViewModels; }
        }

        public RecordListOrganizeTypeOptionsViewViewModel()
        {
            this.recordListOrganizeTypeOptionViewViewModels = new ObservableCollection<RecordListOrganizeTypeOptionViewViewModel>();
        }
    }
    
    /// <summary>
    /// One entry in the option list: Title is the text shown, and RecordOrganizeType is the value
    /// the choice carries.
    /// </summary>
    internal class RecordListOrganizeTypeOptionViewViewModel : ViewModelBase
    {
        private string title;
        private RecordOrganizeTypes recordOrganizeType;

        public string Title 
        {
            get { return this.title; }
            set 
            {
                if (this.title != value)
                {
                    this.title = value;

                    this.OnPropertyChanged("Title");
                }
            }
        }

        public RecordOrganizeTypes RecordOrganizeType
        {
            get { return this.recordOrganizeType; }
            set 
            {
                // Enums compare by value, so selecting the same organize type again raises
                // nothing.
                if (this.recordOrganizeType != value)
                {
                    this.recordOrganizeType = value;

                    this.OnPropertyChanged("RecordOrganizeType");
                }
            }
        }
    }
}
