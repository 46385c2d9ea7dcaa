/*
 * Holds one node of a bindable tree: an id and title plus two child lists, one of nested category
 * nodes and one of record view models, so a category can hold both subcategories and records. Each
 * setter raises a change notification only when the value actually differs.
 */
using System;
using System.Collections.ObjectModel;
using ElvaRia.Upload.Forms.ViewModels;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal class CategoryViewViewModel : ViewModelBase
    {
        #region Data
        String id;
        String title;
        ObservableCollection<CategoryViewViewModel> childCategoryViewViewModels;
        ObservableCollection<RecordViewViewModel> childRecordViewViewModels;
        #endregion
        
        #region Properties
        public String Id
        {
            get { return id; }
            set
            {
                // The string != operator compares text, not references, so assigning an equal
                // string raises no notification.
                if (this.id != value)
                {
                    this.id = value;
                    OnPropertyChanged("Id");
                }
            }
        }

        public String Title
        {
            get { return title; }
            set
            {
                if (this.title != value)
                {
                    this.title = value;
                    OnPropertyChanged("Title");
                }
            }
        }
        
        public ObservableCollection<CategoryViewViewModel> ChildCategoryViewViewModels
        {
            get { return childCategoryViewViewModels; }
            set
            {
                // Compared by reference: a different list instance raises a notification even if
                // it holds the same items, while adds and removes inside the list are reported by
                // the collection itself, not by this property.
                if (!Object.ReferenceEquals(childCategoryViewViewModels, value))
                {
                    childCategoryViewViewModels = value;
                    OnPropertyChanged("ChildCategoryViewViewModels");
                }
            }
        }
        
        public ObservableCollection<RecordViewViewModel> ChildRecordViewViewModels
        {
            get { return childRecordViewViewModels; }
            set
            {
                if (!Object.ReferenceEquals(childRecordViewViewModels, value))
                {
                    childRecordViewViewModels = value;
                    OnPropertyChanged("ChildRecordViewViewModels");
                }
            }
        }
        #endregion
        
        #region CategoryViewViewModel
        /// <summary>
        /// Both child lists start empty rather than null, so callers and bindings can add children
        /// without creating a list first.
        /// </summary>
        public CategoryViewViewModel()
        {
            this.childCategoryViewViewModels = new ObservableCollection<CategoryViewViewModel>();
            this.childRecordViewViewModels = new ObservableCollection<RecordViewViewModel>();
        }
        #endregion
    }
}
