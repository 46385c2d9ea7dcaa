/*
 * Base for each library tree node, holding the bindable state that category and record nodes
 * share: visibility, enabled and checkable flags, title, check state, checkbox visibility,
 * expansion, record list type and sort tag. Every setter except LibraryDataModel compares against
 * the current value and raises PropertyChanged only on a real change. Category nodes rely on this
 * to refresh their filtered child views. Subclasses compute a sort string in GetSortingTag, which
 * is kept apart from the stored SortingTag property that the category view actually sorts by.
 */
using System.Windows;
using System.Windows.Controls;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    internal abstract class LibraryTreeNodeViewViewModel
        : ViewModelBase
    {
        /// <summary>
        /// Starts false, so a category is hidden until a visible record child is added or the
        /// filter accepts it.
        /// </summary>
        private bool isVisible;

        private bool isEnabled;

        private bool isCheckable;

        private bool isSelectOptionEnabled;

        private string title;

        private LibraryDataModel libraryDataModel;

        /// <summary>
        /// Nullable so a three-state WPF CheckBox can bind null as its indeterminate state; the
        /// constructor starts it at false, not null.
        /// </summary>
        private bool? isChecked;

        private Visibility checkboxVisibility;

        private bool isExpanded;

        private RecordListTypes recordListType;

        private string sortingTag;

        /// <summary>
        /// Returns a computed string only; nothing here copies it into SortingTag, which is what
        /// the category's SortDescription reads.
        /// </summary>
        public abstract string GetSortingTag();

        public bool IsVisible
        {
            get
            {
                return this.isVisible;
            }

            set
            {
                if (this.isVisible != value)
                {
                    this.isVisible = value;
                    this.OnPropertyChanged("IsVisible");
                }
            }
        }

        public bool IsEnabled
        {
            get
            {
                return this.isEnabled;
            }

            set
            {
                if (this.isEnabled != value)
                {
                    this.isEnabled = value;
                    this.OnPropertyChanged("IsEnabled");
                }
            }
        }

        public bool IsCheckable
        {
            get
            {
                return this.isCheckable;
            }

            set
            {
                if (this.isCheckable != value)
                {
                    this.isCheckable = value;
                    this.OnPropertyChanged("IsCheckable");
                }
            }
        }

        public bool IsSelectOptionEnabled
        {
            get
            {
                return this.isSelectOptionEnabled;
            }

            set
            {
                if (this.isSelectOptionEnabled != value)
                {
                    this.isSelectOptionEnabled = value;
                    this.OnPropertyChanged("IsSelectOptionEnabled");
                }
            }
        }

        public string Title
        {
            get
            {
                return this.title;
            }

            set
            {
                if (this.title != value)
                {
                    this.title = value;
                    this.OnPropertyChanged("Title");
                }
            }
        }

        /// <summary>
        /// This setter raises no PropertyChanged, so bindings to LibraryDataModel do not see a
        /// replacement model.
        /// </summary>
        public LibraryDataModel LibraryDataModel
        {
            get
            {
                return this.libraryDataModel;
            }
            set
            {
                if (this.libraryDataModel != value)
                {
                    this.libraryDataModel = value;
                }
            }
        }

        public bool? IsChecked
        {
            get
            {
                return this.isChecked;
            }

            set
            {
                if (this.isChecked != value)
                {
                    this.isChecked = value;
                    this.OnPropertyChanged("IsChecked");
                }
            }
        }

        public Visibility CheckboxVisibility
        {
            get
            {
                return this.checkboxVisibility;
            }

            set
            {
                if (this.checkboxVisibility != value)
                {
                    this.checkboxVisibility = value;
                    this.OnPropertyChanged("CheckboxVisibility");
                }
            }
        }

        public bool IsExpanded
        {
            get
            {
                return this.isExpanded;
            }

            set
            {
                if (this.isExpanded != value)
                {
                    this.isExpanded = value;
                    this.OnPropertyChanged("IsExpanded");
                }
            }
        }

        /// <summary>
        /// A category node passes this value to IRecordListDisplayer.IsVisible when filtering its
        /// record children.
        /// </summary>
        public RecordListTypes RecordListType
        {
            get
            {
                return this.recordListType;
            }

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
        /// The property the category CollectionViewSource sorts on in ascending string order; a
        /// change raises PropertyChanged.
        /// </summary>
        public string SortingTag
        {
            get
            {
                return this.sortingTag;
            }

            set
            {
                if (this.sortingTag != value)
                {
                    this.sortingTag = value;
                    this.OnPropertyChanged("SortingTag");
                }
            }
        }

        /// <summary>
        /// Title starts empty, not null; the node starts enabled and unchecked with its checkbox
        /// shown. IsVisible, IsCheckable and IsExpanded keep their default of false.
        /// </summary>
        public LibraryTreeNodeViewViewModel()
        {
            this.title = string.Empty;
            this.isChecked = false;
            this.isEnabled = true;
            this.isSelectOptionEnabled = true;
            this.checkboxVisibility = Visibility.Visible;
        }
    }
}
