/*
 * Common base for nodes in the library tree, used by both category nodes and video nodes. It
 * carries the display state a tree item binds to (title, checked state, checkbox visibility,
 * expansion, enabled and visible flags), the LibraryBaseData the node stands for, and a
 * SortingTag. The parent category's collection view sorts on SortingTag in ascending order.
 * Subclasses supply GetSortingTag, but the base never calls it or writes SortingTag itself, so
 * whoever builds a node must copy the computed tag into SortingTag for sorting to use it.
 */
using ElvaRia.LocalCache.Manager.Models;
using System.Windows;

namespace ElvaRia.LocalCache.Manager.ViewModels
{
    public abstract class LibraryTreeNodeViewModel : ViewModelBase
    {
        #region Properties
        /// <summary>
        /// For video nodes, the parent category's filter writes this from the display controller
        /// each time the view filters. For category nodes the filter only reads it, and a change on
        /// a child category makes the parent refresh its view.
        /// </summary>
        private bool _isVisible;
        public bool IsVisible
        {
            get { return _isVisible; }
            set
            {
                if (_isVisible != value)
                {
                    _isVisible = value;
                    OnPropertyChanged("IsVisible");
                }
            }
        }

        private bool _isEnabled;
        public bool IsEnabled
        {
            get { return _isEnabled; }
            set
            {
                if (_isEnabled != value)
                {
                    _isEnabled = value;
                    OnPropertyChanged("IsEnabled");
                }
            }
        }

        private bool _isVideo;
        public bool IsVideo
        {
            get { return _isVideo; }
            set
            {
                if (_isVideo != value)
                {
                    _isVideo = value;
                    OnPropertyChanged("IsVideo");
                }
            }
        }

        private bool _isCheckable;
        public bool IsCheckable
        {
            get { return _isCheckable; }
            set {
                if (_isCheckable != value)
                {
                    _isCheckable = value;
                    OnPropertyChanged("IsCheckable");
                }
            }
        }

        private bool _isSelectOptionEnabled;
        public bool IsSelectOptionEnabled
        {
            get
            {
                return _isSelectOptionEnabled;
            }
            set
            {
                if (_isSelectOptionEnabled != value)
                {
                    _isSelectOptionEnabled = value;
                    OnPropertyChanged("IsSelectOptionEnabled");
                }
            }
        }

        private string _title;
        public string Title
        {
            get { return _title; }
            set {
                if (_title != value)
                {
                    _title = value;
                    OnPropertyChanged("Title");
                }
            }
        }

        /// <summary>
        /// Unlike the other properties, this setter raises no PropertyChanged, so bindings on it do
        /// not see reassignment. GetSortingTag reads its Id and falls back to 0 when it is null.
        /// </summary>
        private LibraryBaseData _libraryTreeNodeBaseData;
        public LibraryBaseData LibraryTreeNodeBaseData
        {
            get { return _libraryTreeNodeBaseData; }
            set {
                if (_libraryTreeNodeBaseData != value)
                {
                    _libraryTreeNodeBaseData = value;
                }
            }
        }

        /// <summary>
        /// Nullable so a checkbox can hold a third, null state besides true and false; it starts
        /// false.
        /// </summary>
        private bool? _isChecked;
        public bool? IsChecked
        {
            get { return _isChecked; }
            set {
                if (_isChecked != value)
                {
                    _isChecked = value;
                    OnPropertyChanged("IsChecked");
                }
            }
        }

        private Visibility _checkboxVisibility;
        public Visibility CheckboxVisibility
        {
            get { return _checkboxVisibility; }
            set {
                if (_checkboxVisibility != value)
                {
                    _checkboxVisibility = value;
                    OnPropertyChanged("CheckboxVisibility");
                }
            }
        }

        private bool _isExpanded;
        public bool IsExpanded
        {
            get { return _isExpanded; }
            set {
                if (_isExpanded != value)
                {
                    _isExpanded = value;
                    OnPropertyChanged("IsExpanded");
                }
            }
        }

        /// <summary>
        /// The parent's view sorts by this property name, so the tag must be set before items are
        /// added or the view is refreshed for the order to reflect it.
        /// </summary>
        private string _sortingTag;
        public string SortingTag
        {
            get { return _sortingTag; }
            set
            {
                if (_sortingTag != value)
                {
                    _sortingTag = value;
                    OnPropertyChanged("SortingTag");
                }
            }
        }
        #endregion Properties

        #region Constructors

        /// <summary>
        /// Defaults are an empty title, unchecked, enabled, select option enabled and checkbox
        /// visible. IsVisible, IsVideo, IsCheckable and IsExpanded stay false.
        /// </summary>
        public LibraryTreeNodeViewModel()
        {
            _title = string.Empty;
            _isChecked = false;
            _isEnabled = true;
            _isSelectOptionEnabled = true;
            _checkboxVisibility = Visibility.Visible;
        }
        #endregion Constructors

        #region Methods
        public abstract string GetSortingTag();
        #endregion Methods
    }
}
