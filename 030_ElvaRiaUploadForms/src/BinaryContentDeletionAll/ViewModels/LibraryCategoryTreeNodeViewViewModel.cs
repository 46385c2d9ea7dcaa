/*
 * Keeps a category node's children in an observable collection and shows them through a
 * CollectionViewSource that is sorted by SortingTag and filtered per item. When children are added
 * or removed, or the whole collection is replaced, the node subscribes to or unsubscribes from
 * PropertyChanged on the record data models and on the child category nodes. It also marks itself
 * visible once an added record child is visible. A change to a record's Selected or BeingRemoved,
 * or to a child category's IsVisible, refreshes the view through DispatchWpf. The filter asks the
 * IRecordListDisplayer service about each record and writes the answer back to that record node.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.ServiceModel;
using System.Windows.Data;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Controllers;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{  
    internal class LibraryCategoryTreeNodeViewViewModel
        : LibraryTreeNodeViewViewModel
    {
        /// <summary>
        /// Backing list of child nodes; its CollectionChanged handler must stay attached to
        /// whichever instance is current, or added and removed children are never hooked or
        /// unhooked.
        /// </summary>
        private System.Collections.ObjectModel.ObservableCollection<LibraryTreeNodeViewViewModel> libraryTreeNodeViewViewModels;

        /// <summary>
        /// Created once in the constructor; the collection setter only retargets its Source, so the
        /// sort description and filter handler stay attached.
        /// </summary>
        private CollectionViewSource libraryTreeNodeViewCollectionView;

        public System.Collections.ObjectModel.ObservableCollection<LibraryTreeNodeViewViewModel> LibraryTreeNodeViewViewModels
        {
            get
            {
                return this.libraryTreeNodeViewViewModels;
            }

            set
            {
                // Reference comparison: assigning the same instance again does nothing, so
                // handlers are not attached twice.
                if (this.libraryTreeNodeViewViewModels != value)
                {
                    if (this.libraryTreeNodeViewViewModels != null)
                    {
                        // The old collection is detached and its items unhooked first, so its
                        // later changes and its items' property changes no longer refresh this
                        // node's view.
                        this.libraryTreeNodeViewViewModels.CollectionChanged -= new NotifyCollectionChangedEventHandler(this.libraryTreeNodeViewViewModels_CollectionChanged);
                        this.UpdateAfterRemoveLibraryTreeNodeViewViewModel(this.libraryTreeNodeViewViewModels);
                    }

                    this.libraryTreeNodeViewViewModels = value;

                    if (value != null)
                    {
                        value.CollectionChanged += new NotifyCollectionChangedEventHandler(this.libraryTreeNodeViewViewModels_CollectionChanged);
                        // Every item of the new collection is treated as just added: handlers are
                        // hooked and IsVisible may turn true.
                        this.UpdateAfterAddLibraryTreeNodeViewViewModel(value);
                    }

                    // With a null value the view is left without a source and no items are hooked.
                    this.libraryTreeNodeViewCollectionView.Source = value;
                    this.OnPropertyChanged("LibraryTreeNodeViewViewModels");
                }
            }
        }

        public CollectionViewSource LibraryTreeNodeViewCollectionView
        {
            get
            {
                return this.libraryTreeNodeViewCollectionView;
            }

            set
            {
                if (this.libraryTreeNodeViewCollectionView != value)
                {
                    this.libraryTreeNodeViewCollectionView = value;
                    this.OnPropertyChanged("LibraryTreeNodeViewCollectionView");
                }
            }
        }

        public LibraryCategoryTreeNodeViewViewModel()
        {
            this.libraryTreeNodeViewViewModels = new System.Collections.ObjectModel.ObservableCollection<LibraryTreeNodeViewViewModel>();
            this.libraryTreeNodeViewViewModels.CollectionChanged += new NotifyCollectionChangedEventHandler(this.libraryTreeNodeViewViewModels_CollectionChanged);

            // The view wraps the same collection instance; replacing
            // LibraryTreeNodeViewViewModels through the setter moves this view and the
            // CollectionChanged handler to the new collection.
            this.libraryTreeNodeViewCollectionView = new CollectionViewSource { Source = this.libraryTreeNodeViewViewModels };
            // Sorting reads the stored SortingTag property, not GetSortingTag; a node whose
            // SortingTag was never set sorts as null.
            this.libraryTreeNodeViewCollectionView.SortDescriptions.Add(new SortDescription("SortingTag", ListSortDirection.Ascending));
            this.libraryTreeNodeViewCollectionView.Filter += new FilterEventHandler(this.libraryTreeNodeViewCollectionView_Filter);
        }

        public override string GetSortingTag()
        {
            // A null model gives id 0 and a null title gives an empty string. For example, title "
            // Docs " with id 7 yields SORTING_TAG_CATEGORY_PREFIX followed by "Docs_7".
            int id = this.LibraryDataModel == null ? 0 : this.LibraryDataModel.Id;
            var title = this.Title == null ? string.Empty : this.Title.Trim();

            return string.Format("{0}{1}_{2}", Constants.SORTING_TAG_CATEGORY_PREFIX, title, id);
        }

        /// <summary>
        /// Every item must be a LibraryTreeNodeViewViewModel, and each record node must hold a
        /// LibraryRecordModel; otherwise the Cast calls throw InvalidCastException when the
        /// sequence is enumerated.
        /// </summary>
        private IEnumerable<LibraryRecordModel> GetLibraryRecordModels(System.Collections.IList items)
        {
            return items.Cast<LibraryTreeNodeViewViewModel>()
                .Where(ltnvvm => ltnvvm is LibraryRecordTreeNodeViewViewModel)
                .Cast<LibraryRecordTreeNodeViewViewModel>()
                .Select(lrtnvvm => lrtnvvm.LibraryDataModel)
                .Cast<LibraryRecordModel>();
        }

        private IEnumerable<LibraryCategoryTreeNodeViewViewModel> GetLibraryCategoryTreeNodeViewViewModels(System.Collections.IList items)
        {
            return items.Cast<LibraryTreeNodeViewViewModel>()
                .Where(ltnvvm => ltnvvm is LibraryCategoryTreeNodeViewViewModel)
                .Cast<LibraryCategoryTreeNodeViewViewModel>();
        }

        private IEnumerable<LibraryRecordTreeNodeViewViewModel> GetLibraryRecordTreeNodeViewViewModels(System.Collections.IList items)
        {
            return items.Cast<LibraryTreeNodeViewViewModel>()
                .Where(ltnvvm => ltnvvm is LibraryRecordTreeNodeViewViewModel)
                .Cast<LibraryRecordTreeNodeViewViewModel>();
        }

        /// <summary>
        /// Used both for CollectionChanged additions and for a whole new collection. Visibility is
        /// only ever switched on here, never off.
        /// </summary>
        private void UpdateAfterAddLibraryTreeNodeViewViewModel(System.Collections.IList items)
        {
            foreach (var lrm in this.GetLibraryRecordModels(items))
                lrm.PropertyChanged += new PropertyChangedEventHandler(this.libraryRecordModel_PropertyChanged);

            foreach (var lctnvvm in this.GetLibraryCategoryTreeNodeViewViewModels(items))
                lctnvvm.PropertyChanged += new PropertyChangedEventHandler(this.libraryCategoryTreeNodeViewViewModel_PropertyChanged);

            // Only record children count; an added visible child category does not make this node
            // visible. The loop stops at the first visible record.
            foreach (var ltnvvm in this.GetLibraryRecordTreeNodeViewViewModels(items))
            {
                if (ltnvvm.IsVisible == true)
                {
                    this.IsVisible = true;
                    break;
                }
            }
        }

        /// <summary>
        /// Only unhooks handlers. IsVisible is not recomputed, so the node stays visible after its
        /// last visible record is removed.
        /// </summary>
        private void UpdateAfterRemoveLibraryTreeNodeViewViewModel(System.Collections.IList items)
        {
            foreach (LibraryRecordModel lrm in this.GetLibraryRecordModels(items))
                lrm.PropertyChanged -= new PropertyChangedEventHandler(this.libraryRecordModel_PropertyChanged);

            foreach (var lctnvvm in this.GetLibraryCategoryTreeNodeViewViewModels(items))
                lctnvvm.PropertyChanged -= new PropertyChangedEventHandler(this.libraryCategoryTreeNodeViewViewModel_PropertyChanged);
        }

        private void libraryCategoryTreeNodeViewViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var s = (LibraryCategoryTreeNodeViewViewModel)sender;
            var pn = e.PropertyName;

            switch (pn)
            {
                case "IsVisible":
                    // Refresh re-runs the filter and sort over every child, so a category that
                    // became hidden drops out of this node's view.
                    UiInvokeExtensioncs.DispatchWpf(() => this.libraryTreeNodeViewCollectionView.View.Refresh());
                    break;
            }
        }

        private void libraryRecordModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var s = (LibraryRecordModel)sender;
            var pn = e.PropertyName;

            switch (pn)
            {
                // Either flag re-runs the filter, which asks the displayer service again whether
                // the record should stay shown.
                case "Selected":
                case "BeingRemoved":
                    UiInvokeExtensioncs.DispatchWpf(() => this.libraryTreeNodeViewCollectionView.View.Refresh());
                    break;
            }
        }

        /// <summary>
        /// Only Add and Remove are handled; items that arrive or leave through Replace, Move or
        /// Reset are not hooked or unhooked.
        /// </summary>
        private void libraryTreeNodeViewViewModels_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    this.UpdateAfterAddLibraryTreeNodeViewViewModel(e.NewItems);
                    break;

                case NotifyCollectionChangedAction.Remove:
                    this.UpdateAfterRemoveLibraryTreeNodeViewViewModel(e.OldItems);
                    break;
            }
        }

        private void libraryTreeNodeViewCollectionView_Filter(object sender, FilterEventArgs e)
        {
            // The service is looked up again for every item on every filter pass.
            var opService = BasicServiceProvider.Services.GetService<IRecordListDisplayer>();
            var ltnvvm = e.Item as LibraryTreeNodeViewViewModel;

            var recordListType = this.RecordListType;
            // The view must contain only tree nodes; any other item leaves ltnvvm null and this
            // line throws.
            var libraryDataModel = ltnvvm.LibraryDataModel;
            var isVisible = false;

            if (libraryDataModel is LibraryCategoryModel)
            {
                // Category children are not re-evaluated here. Their own IsVisible is used, and
                // changes to it reach this view through
                // libraryCategoryTreeNodeViewViewModel_PropertyChanged.
                isVisible = ltnvvm.IsVisible;
            }
            else
            {
                isVisible = opService.IsVisible(recordListType, libraryDataModel);
                // The result is stored on the record node, so
                // UpdateAfterAddLibraryTreeNodeViewViewModel reads the current filter result when
                // the node is added to a category.
                ltnvvm.IsVisible = isVisible;
            }

            if (isVisible)
            {
                e.Accepted = true;
            }
            else
            {
                e.Accepted = false;
            }
        }
    }
}
