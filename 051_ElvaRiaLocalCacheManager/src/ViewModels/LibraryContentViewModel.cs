/*
 * Holds the state for the library content area: a control panel, the root category node whose
 * children form the tree, an empty-library message, and three Visibility flags that decide which
 * of these the view shows. Every setter compares first and raises PropertyChanged through
 * ViewModelBase only on a real change, and only while RaisingEvent is true. The constructor starts
 * in the empty state: the category node and the empty message are visible and the tree view is
 * collapsed. Other code assigns the child view models and flips the flags.
 */
using System.Windows;

namespace ElvaRia.LocalCache.Manager.ViewModels
{
    public class LibraryContentViewModel : ViewModelBase
    {
        #region Properties
        private LibraryControlPanelViewModel _controlPanelViewModel;
        public LibraryControlPanelViewModel ControlPanelViewModel
        {
            get { return _controlPanelViewModel; }
            set {
                if (_controlPanelViewModel != value)
                {
                    _controlPanelViewModel = value;
                    OnPropertyChanged("ControlPanelViewModel");
                }
            }
        }

        /// <summary>
        /// Root of the displayed tree. Its own collection view sorts children by SortingTag and
        /// filters them by visibility, so replacing this instance swaps the whole tree in one
        /// notification.
        /// </summary>
        private LibraryCategoryNodeViewModel _categoryNodeViewModel;
        public LibraryCategoryNodeViewModel CategoryNodeViewModel
        {
            get { return _categoryNodeViewModel; }
            set {
                if (_categoryNodeViewModel != value)
                {
                    _categoryNodeViewModel = value;
                    OnPropertyChanged("CategoryNodeViewModel");
                }
            }
        }

        private Visibility _categoryNodeViewModelVisibility;
        public Visibility CategoryNodeViewModelVisibility
        {
            get { return _categoryNodeViewModelVisibility; }
            set {
                if (_categoryNodeViewModelVisibility != value)
                {
                    _categoryNodeViewModelVisibility = value;
                    OnPropertyChanged("CategoryNodeViewModelVisibility");
                }
            }
        }

        private Visibility _libraryContentTreeViewVisibility;
        public Visibility LibraryContentTreeViewVisibility
        {
            get { return _libraryContentTreeViewVisibility; }
            set {
                if (_libraryContentTreeViewVisibility != value)
                {
                    _libraryContentTreeViewVisibility = value;
                    OnPropertyChanged("LibraryContentTreeViewVisibility");
                }
            }
        }

        private MessageViewModel _libraryContentEmptyMessageViewModel;
        public MessageViewModel LibraryContentEmptyMessageViewModel
        {
            get { return _libraryContentEmptyMessageViewModel; }
            set {
                if (_libraryContentEmptyMessageViewModel != value)
                {
                    _libraryContentEmptyMessageViewModel = value;
                    OnPropertyChanged("LibraryContentEmptyMessageViewModel");
                }
            }
        }

        private Visibility _libraryContentEmptyMessageViewModelVisibility;
        public Visibility LibraryContentEmptyMessageViewModelVisibility
        {
            get { return _libraryContentEmptyMessageViewModelVisibility; }
            set {
                if (_libraryContentEmptyMessageViewModelVisibility != value)
                {
                    _libraryContentEmptyMessageViewModelVisibility = value;
                    OnPropertyChanged("LibraryContentEmptyMessageViewModelVisibility");
                }
            }
        }
        #endregion Properties

        #region Constructors

        /// <summary>
        /// Fields are written directly, not through the setters, so no PropertyChanged fires here.
        /// ControlPanelViewModel, CategoryNodeViewModel and LibraryContentEmptyMessageViewModel
        /// stay null until assigned.
        /// </summary>
        public LibraryContentViewModel()
       {
           _categoryNodeViewModelVisibility = Visibility.Visible;
           // Collapsed, together with a Visible empty message, means the view opens showing the
           // empty-library message instead of the tree.
           _libraryContentTreeViewVisibility = Visibility.Collapsed;
           _libraryContentEmptyMessageViewModelVisibility = Visibility.Visible;
       }
        #endregion Constructors
    }
}
