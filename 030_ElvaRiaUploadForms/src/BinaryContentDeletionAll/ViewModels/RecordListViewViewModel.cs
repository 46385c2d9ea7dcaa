/*
 * Holds the bindable state of a record list screen: its list type, its title, a nested control
 * view model and three content areas (a library category tree, a record grid and an empty-list
 * message), each kept as a child view model with its own Visibility, plus a separate content-view
 * visibility. The constructor sets the starting layout, with the tree and the empty message shown
 * and the grid and the content view collapsed. Each setter stores and notifies only when the value
 * differs from the stored one. The child view models start null and are supplied by callers, and
 * nothing here switches the visibilities between states.
 */
using System.Windows;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    internal class RecordListViewViewModel : ViewModelBase
    {
        /// <summary>
        /// Writes the backing fields directly rather than through the properties, so construction
        /// raises no change notifications, and these values are simply what bindings read first.
        /// </summary>
        public RecordListViewViewModel()
        {
            // Visible is also Visibility's default value, so the two Visible assignments only make
            // the starting state explicit, while the two Collapsed ones actually change it.
            this.libraryCategoryTreeNodeViewViewModelVisibility = Visibility.Visible;
            this.recordListGridViewViewModelVisibility = Visibility.Collapsed;
            this.recordListContentViewVisibility = Visibility.Collapsed;
            this.recordListEmptyViewViewModelVisibility = Visibility.Visible;
        }

        /// <summary>
        /// Not set in the constructor, so it starts at the zero value of RecordListTypes.
        /// </summary>
        private RecordListTypes recordListType;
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
        /// Starts null, so assigning null first raises nothing, while assigning an empty string
        /// does, because null and empty compare as different.
        /// </summary>
        private string recordListViewTitle;
        public string RecordListViewTitle
        {
            get
            {
                return this.recordListViewTitle;
            }
            set
            {
                if (this.recordListViewTitle != value)
                {
                    this.recordListViewTitle = value;
                    this.OnPropertyChanged("RecordListViewTitle");
                }
            }
        }

        /// <summary>
        /// Child view models such as this one stay null until assigned, so bindings against their
        /// members find nothing before then.
        /// </summary>
        private RecordListControlViewViewModel recordListControlViewViewModel;
        public RecordListControlViewViewModel RecordListControlViewViewModel
        {
            get
            {
                return this.recordListControlViewViewModel;
            }
            set
            {
                // Compares by reference unless the type overloads ==, so replacing an instance
                // with another that has equal contents still notifies.
                if (this.recordListControlViewViewModel != value)
                {
                    this.recordListControlViewViewModel = value;
                    this.OnPropertyChanged("RecordListControlViewViewModel");
                }
            }
        }

        private LibraryCategoryTreeNodeViewViewModel libraryCategoryTreeNodeViewViewModel;
        public LibraryCategoryTreeNodeViewViewModel LibraryCategoryTreeNodeViewViewModel
        {
            get
            {
                return this.libraryCategoryTreeNodeViewViewModel;
            }
            set
            {
                if (this.libraryCategoryTreeNodeViewViewModel != value)
                {
                    this.libraryCategoryTreeNodeViewViewModel = value;
                    this.OnPropertyChanged("LibraryCategoryTreeNodeViewViewModel");
                }
            }
        }

        private Visibility libraryCategoryTreeNodeViewViewModelVisibility;
        public Visibility LibraryCategoryTreeNodeViewViewModelVisibility
        {
            get
            {
                return this.libraryCategoryTreeNodeViewViewModelVisibility;
            }
            set
            {
                if (this.libraryCategoryTreeNodeViewViewModelVisibility != value)
                {
                    this.libraryCategoryTreeNodeViewViewModelVisibility = value;
                    this.OnPropertyChanged("LibraryCategoryTreeNodeViewViewModelVisibility");
                }
            }
        }

        private RecordListGridViewViewModel recordListGridViewViewModel;
        public RecordListGridViewViewModel RecordListGridViewViewModel
        {
            get
            {
                return this.recordListGridViewViewModel;
            }
            set
            {
                if (this.recordListGridViewViewModel != value)
                {
                    this.recordListGridViewViewModel = value;
                    this.OnPropertyChanged("RecordListGridViewViewModel");
                }
            }
        }

        private Visibility recordListGridViewViewModelVisibility;
        public Visibility RecordListGridViewViewModelVisibility
        {
            get
            {
                return this.recordListGridViewViewModelVisibility;
            }
            set
            {
                if (this.recordListGridViewViewModelVisibility != value)
                {
                    this.recordListGridViewViewModelVisibility = value;
                    this.OnPropertyChanged("RecordListGridViewViewModelVisibility");
                }
            }
        }

        /// <summary>
        /// The content view has no paired view model here, so its visibility is tracked on its own.
        /// </summary>
        private Visibility recordListContentViewVisibility;
        public Visibility RecordListContentViewVisibility
        {
            get
            {
                return this.recordListContentViewVisibility;
            }
            set
            {
                if (this.recordListContentViewVisibility != value)
                {
                    this.recordListContentViewVisibility = value;
                    this.OnPropertyChanged("RecordListContentViewVisibility");
                }
            }
        }

        /// <summary>
        /// Typed as the general MessageViewViewModel, unlike the other children, which have
        /// list-specific types.
        /// </summary>
        private MessageViewViewModel recordListEmptyViewViewModel;
        public MessageViewViewModel RecordListEmptyViewViewModel
        {
            get
            {
                return this.recordListEmptyViewViewModel;
            }
            set
            {
                if (this.recordListEmptyViewViewModel != value)
                {
                    this.recordListEmptyViewViewModel = value;
                    this.OnPropertyChanged("RecordListEmptyViewViewModel");
                }
            }
        }

        private Visibility recordListEmptyViewViewModelVisibility;
        public Visibility RecordListEmptyViewViewModelVisibility
        {
            get
            {
                return this.recordListEmptyViewViewModelVisibility;
            }
            set
            {
                if (this.recordListEmptyViewViewModelVisibility != value)
                {
                    this.recordListEmptyViewViewModelVisibility = value;
                    // As in every setter, the literal must match the property name exactly, or the
                    // name given to OnPropertyChanged no longer identifies this property.
                    this.OnPropertyChanged("RecordListEmptyViewViewModelVisibility");
                }
            }
        }
    }
}
