/*
 * Holds the state bound to the record list's command area: a select-all label, the root of a
 * library category tree, the start button's view model and the options for how records are
 * organized. Each property keeps a backing field. Its setter calls OnPropertyChanged with the
 * property's own name only when the new value differs, so assigning the same value again raises
 * nothing. No constructor is declared, so every field starts null until the owner assigns it.
 */
using ElvaRia.Upload.Forms.ViewModels;
using xp = XPTable.Models;
using ElvaRia.Upload.Forms.Models;
using System.Windows;
using ElvaRia.Upload.Forms.Views;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using XPTable;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    /// <summary>
    /// Nothing here links the four properties to each other; each one changes on its own, and the
    /// owner decides when to set them.
    /// </summary>
    internal class RecordListControlCommandViewViewModel : ViewModelBase
    {
        private string selectAllText;
        private LibraryCategoryTreeNodeViewViewModel rootLibraryCategoryTreeNodeViewViewModel;
        private Forms.ViewModels.ButtonViewModel startCommandViewViewModel;
        private RecordListOrganizeTypeOptionsViewViewModel recordListOrganizeTypeOptionsViewViewModel;

        public string SelectAllText
        {
            get { return this.selectAllText; }
            set
            {
                // String comparison is by value, so setting an equal but separate string instance
                // raises no notification.
                if (this.selectAllText != value)
                {
                    this.selectAllText = value;

                    this.OnPropertyChanged("SelectAllText");
                }
            }
        }

        public LibraryCategoryTreeNodeViewViewModel RootLibraryCategoryTreeNodeViewViewModel
        {
            get { return this.rootLibraryCategoryTreeNodeViewViewModel; }
            set
            {
                // View model types compare by reference. Assigning a different instance with the
                // same contents still counts as a change and raises a notification.
                if (this.rootLibraryCategoryTreeNodeViewViewModel != value)
                {
                    this.rootLibraryCategoryTreeNodeViewViewModel = value;

                    this.OnPropertyChanged("RootLibraryCategoryTreeNodeViewViewModel");
                }
            }
        }

        public Forms.ViewModels.ButtonViewModel StartCommandViewViewModel
        {
            get
            {
                return this.startCommandViewViewModel;
            }
            set
            {
                if (this.startCommandViewViewModel != value)
                {
                    this.startCommandViewViewModel = value;

                    this.OnPropertyChanged("StartCommandViewViewModel");
                }
            }
        }

        public RecordListOrganizeTypeOptionsViewViewModel RecordListOrganizeTypeOptionsViewViewModel
        {
            get
            {
                return this.recordListOrganizeTypeOptionsViewViewModel;
            }
            set
            {
                if (this.recordListOrganizeTypeOptionsViewViewModel != value)
                {
                    this.recordListOrganizeTypeOptionsViewViewModel = value;

                    this.OnPropertyChanged("RecordListOrganizeTypeOptionsViewViewModel");
                }
            }
        }
    }
}
