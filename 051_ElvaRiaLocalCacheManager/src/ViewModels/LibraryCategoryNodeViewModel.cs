using System.Collections.ObjectModel;
using System.Windows.Data;
using ElvaRia.LocalCache.Manager.Models;
using ElvaRia.LocalCache.Manager.Controllers;
using System.ComponentModel;
using ElvaRia.LocalCache.Manager.Interfaces;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms;
using System.Collections.Specialized;
using System.Collections;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElvaRia.LocalCache.Manager.ViewModels
{
    /// <summary>
    /// A category node. LibraryTreeNodeViewModels holds every child whatever its visibility, while
    /// LibraryTreeNodeCollectionView exposes them sorted and filtered.
    /// </summary>
    public class LibraryCategoryNodeViewModel : LibraryTreeNodeViewModel
    {
        #region Properties
        //contains a mixture of LibraryVideoNodeViewModel and LibraryCategoryNodeViewModel
        private ObservableCollection<LibraryTreeNodeViewModel> _libraryTreeNodeViewModels;
        public ObservableCollection<LibraryTreeNodeViewModel> LibraryTreeNodeViewModels
        {
            get { return _libraryTreeNodeViewModels; }
            set {
                if (_libraryTreeNodeViewModels != value)
                {
                    _libraryTreeNodeViewModels = value;
                    OnPropertyChanged("LibraryTreeNodeViewModels");
                }
            }
        }

        private CollectionViewSource _libraryTreeNodeCollectionView;
        public CollectionViewSource LibraryTreeNodeCollectionView
        {
            get {
                return _libraryTreeNodeCollectionView;
            }
            set {
                if (_libraryTreeNodeCollectionView != value)
                {
                    _libraryTreeNodeCollectionView = value;
                    OnPropertyChanged("LibraryTreeNodeCollectionView");
                }
            }
        }
        #endregion Properties

        #region Constructors

        public LibraryCategoryNodeViewModel() : base() {
            _libraryTreeNodeViewModels = new ObservableCollection<LibraryTreeNodeViewModel>();
            // Handlers are attached to children only on Add and detached only on Remove. Other
            // collection actions leave subscriptions as they are.
            _libraryTreeNodeViewModels.CollectionChanged += LibraryTreeNodeViewModels_CollectionChanged;

            _libraryTreeNodeCollectionView = new CollectionViewSource();
            _libraryTreeNodeCollectionView.Source = _libraryTreeNodeViewModels;
            // The view sorts on the SortingTag property, not on GetSortingTag, so each child's
            // SortingTag must be assigned before it is added. A tag changed later takes effect
            // only when the view is refreshed.
            _libraryTreeNodeCollectionView.SortDescriptions.Add(new SortDescription("SortingTag", ListSortDirection.Ascending));
            _libraryTreeNodeCollectionView.Filter += LibraryTreeNodeCollectionView_Filter;
        }

        #endregion Constructors

        #region LibraryTreeNodeViewModel
        /// <summary>
        /// The "1_" prefix sorts categories before videos ("2_") under the ascending sort. Example:
        /// title " Maths " with Id 7 gives "1_Maths_7"; with no base data the id is 0, giving
        /// "1_Maths_0".
        /// </summary>
        public override string GetSortingTag()
        {
            int id = LibraryTreeNodeBaseData == null ? 0 : LibraryTreeNodeBaseData.Id;
            string title = Title == null ? string.Empty : Title.Trim();
            return string.Format("{0}{1}_{2}", Constants.SORTING_TAG_CATEGORY_PREFIX, title, id);
        }
        #endregion LibraryTreeNodeViewModel

        #region Collection Handlers

        /// <summary>
        /// Every video node must carry LibraryVideo data. Other data throws InvalidCastException,
        /// and null data fails when the handler is attached.
        /// </summary>
        private IEnumerable<LibraryVideo> GetLibraryVideos(IList items)
        {
            //returns library videos of node view models that has been changed
            return items.Cast<LibraryTreeNodeViewModel>().Where(ltnvm => ltnvm is LibraryVideoNodeViewModel)
                .Cast<LibraryVideoNodeViewModel>().Select(lvnvm => lvnvm.LibraryTreeNodeBaseData).Cast<LibraryVideo>();
        }

        private IEnumerable<LibraryCategoryNodeViewModel> GetLibraryCategoryNodeViewModels(IList items)
        {
            //returns library category node view models that has been changed
            return items.Cast<LibraryTreeNodeViewModel>().Where(ltnvm => ltnvm is LibraryCategoryNodeViewModel)
                .Cast<LibraryCategoryNodeViewModel>();
        }

        private IEnumerable<LibraryVideoNodeViewModel> GetLibraryVideoNodeViewModels(IList items)
        {
            //returns library video node view models that has been changed
            return items.Cast<LibraryTreeNodeViewModel>().Where(ltnvm => ltnvm is LibraryVideoNodeViewModel)
                .Cast<LibraryVideoNodeViewModel>();
        }

        private void TreeNodeViewModelCollectionHandler_ItemAdded(IList items)
        {
            foreach (LibraryVideo lv in GetLibraryVideos(items))
            {
                lv.PropertyChanged += LibraryVideo_PropertyChanged;
            }

            foreach(LibraryCategoryNodeViewModel lcnvm in GetLibraryCategoryNodeViewModels(items))
            {
                lcnvm.PropertyChanged += LibraryCategoryNodeViewModel_PropertyChanged;
            }

            //when adding item, if one of the library video is visible, set IsVisible to true
            foreach (LibraryVideoNodeViewModel lvnvm in GetLibraryVideoNodeViewModels(items))
            {
                if(lvnvm.IsVisible)
                {
                    IsVisible = true;
                    break;
                }
            }
        }

        private void TreeNodeViewModelCollectionHandler_ItemRemoved(IList items)
        {
            foreach (LibraryVideo lv in GetLibraryVideos(items))
            {
                lv.PropertyChanged -= LibraryVideo_PropertyChanged;
            }

            foreach (LibraryCategoryNodeViewModel lcnvm in GetLibraryCategoryNodeViewModels(items))
            {
                lcnvm.PropertyChanged -= LibraryCategoryNodeViewModel_PropertyChanged;
            }
        }
        #endregion CollectionHandlers

        #region Event Handlers
        /// <summary>
        /// This fires for child categories only. Video nodes are not subscribed, so the IsVisible
        /// value the filter writes to them does not trigger another refresh.
        /// </summary>
        private void LibraryCategoryNodeViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            //refresh the visibility of library video node view models as well as itself
            //e.g. a library video node view models that is visible when the category node is visible,
            //when the category node IsVisible is hidden, everything should be refreshed again
            string propertyName = e.PropertyName;
            switch(propertyName)
            {
                case "IsVisible":
                    // Refresh reruns the filter on every child, which also rewrites each video
                    // node's IsVisible.
                    new Action(() =>
                    {
                        _libraryTreeNodeCollectionView.View.Refresh();
                    }).DispatchWpf();
                    break;
                default: break;
            }
        }

        private void LibraryVideo_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
           
        }

        private void LibraryTreeNodeViewModels_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action) {
                case NotifyCollectionChangedAction.Add:
                    TreeNodeViewModelCollectionHandler_ItemAdded(e.NewItems);
                    break;
                case NotifyCollectionChangedAction.Remove:
                    TreeNodeViewModelCollectionHandler_ItemRemoved(e.OldItems);
                    break;
                default: break;
            } 
        }
        #endregion Event Handlers

        #region CollectionView Event Handlers

        private void LibraryTreeNodeCollectionView_Filter(object sender, FilterEventArgs e)
        {
            bool isVisible = false;
            LibraryTreeNodeViewModel libraryTreeNodeViewModel = e.Item as LibraryTreeNodeViewModel;
            ElvaRia.LocalCache.Manager.Models.LibraryBaseData lbd = libraryTreeNodeViewModel.LibraryTreeNodeBaseData;
            // Category children are accepted on their own IsVisible. It defaults to false and is
            // raised when a visible video is added under them.
            if (lbd is LibraryCategory)
            {
                //library category will determine if it's visible based on whether the children visibility has been set
                //the visibility controller of library category node view model will do that
                //note that this is due to we are using the same viewmodel for both top most library category and root library category
                //under normal circumstances category should use the display controller
                isVisible = libraryTreeNodeViewModel.IsVisible;
            }
            else
            {
                // Video visibility comes from the display controller and is written back, so the
                // node's IsVisible matches the filter result.
                ILibraryTreeNodeDisplayController dc = BasicServiceProvider.Services.GetService<ILibraryTreeNodeDisplayController>();
                isVisible = dc.IsVisible(lbd);
                libraryTreeNodeViewModel.IsVisible = isVisible; 
            }

            // Rejected items stay in LibraryTreeNodeViewModels; only the view leaves them out.
            if (isVisible)
            {
                e.Accepted = true;
            }
            else
            {
                e.Accepted = false;
            }
        }
        #endregion CollectionView Event Handlers
    }
}
