/*
 * Represents one row of the record list grid. A row holds a check state and a title; message and
 * error text, each paired with its own Visibility; a progress value; a size as text and as a
 * number; an optional nested chapter grid; and the library record it stands for. Every property
 * except LibraryRecordModel calls OnPropertyChanged with its own name when its value changes. The
 * parent grid sorts rows by ApproximateSize, largest first. The constructor enables the select
 * option and collapses the chapter grid; every other Visibility field starts at the enum default,
 * Visible.
 */
using System;
using ElvaRia.Upload.Forms.ViewModels;
using xp = XPTable.Models;
using ElvaRia.Upload.Forms.Models;
using System.Windows;
using ElvaRia.Upload.Forms.Views;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using XPTable;
using System.Web.Services.Protocols;
using System.Linq.Expressions;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    internal class RecordListGridItemViewViewModel : ViewModelBase
    {
        /// <summary>
        /// Nullable, so the checkbox can hold a third state, null, besides true and false.
        /// </summary>
        private bool? isChecked;
        private Visibility checkboxVisibility;
        private bool isSelectOptionEnabled;
        private string title;
        private string message;
        private Visibility messageVisibility;
        private string errorMessage;
        private Visibility errorMessageVisibility;
        private double progress;
        private Visibility progressVisibility;
        private string displaySize;
        private long approximateSize;
        /// <summary>
        /// Pairs with RecordListChapterGridViewViewModelVisibility, which starts Collapsed;
        /// assigning a grid here does not change that flag.
        /// </summary>
        private RecordListChapterGridViewViewModel recordListChapterGridViewViewModel;
        private Visibility recordListChapterGridViewViewModelVisibility;
        private ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models.LibraryRecordModel libraryRecordModel;
        private RecordListTypes recordListType;

        public bool? IsChecked
        {
            get { return this.isChecked; }
            set
            {
                // Lifted comparison on bool?: null versus false counts as a change, so moving from
                // null to false raises a notification.
                if (this.isChecked != value)
                {
                    this.isChecked = value;

                    this.OnPropertyChanged("IsChecked");
                }
            }
        }

        public Visibility CheckboxVisibility
        {
            get { return this.checkboxVisibility; }
            set
            {
                if (this.checkboxVisibility != value)
                {
                    this.checkboxVisibility = value;

                    this.OnPropertyChanged("CheckboxVisibility");
                }
            }
        }

        public bool IsSelectOptionEnabled
        {
            get { return this.isSelectOptionEnabled; }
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

        public string Message 
        {
            get { return this.message; }
            set 
            {
                if (this.message != value)
                {
                    this.message = value;

                    this.OnPropertyChanged("Message");
                }
            }
        }

        public Visibility MessageVisibility 
        {
            get { return this.messageVisibility; }
            set 
            {
                if (this.messageVisibility != value)
                {
                    this.messageVisibility = value;

                    this.OnPropertyChanged("MessageVisibility");
                }
            }
        }

        public string ErrorMessage
        {
            get { return this.errorMessage; }
            set 
            {
                if (this.errorMessage != value)
                {
                    this.errorMessage = value;

                    this.OnPropertyChanged("ErrorMessage");
                }
            }
        }

        public Visibility ErrorMessageVisibility
        {
            get { return this.errorMessageVisibility; }
            set
            {
                if (this.errorMessageVisibility != value)
                {
                    this.errorMessageVisibility = value;

                    this.OnPropertyChanged("ErrorMessageVisibility");
                }
            }
        }

        public double Progress
        {
            get { return this.progress; }
            set
            {
                // A plain double comparison. NaN never equals itself, so assigning NaN raises a
                // notification every time, even when Progress is already NaN.
                if (this.progress != value)
                {
                    this.progress = value;

                    this.OnPropertyChanged("Progress");
                }
            }
        }

        public Visibility ProgressVisibility
        {
            get { return this.progressVisibility; }
            set
            {
                if (this.progressVisibility != value)
                {
                    this.progressVisibility = value;

                    this.OnPropertyChanged("ProgressVisibility");
                }
            }
        }

        /// <summary>
        /// DisplaySize is text set separately from ApproximateSize, and nothing here keeps the two
        /// in step, so code that changes one must update the other.
        /// </summary>
        public string DisplaySize
        {
            get { return this.displaySize; }
            set 
            {
                if (this.displaySize != value)
                {
                    this.displaySize = value;

                    this.OnPropertyChanged("DisplaySize");
                }
            }
        }

        /// <summary>
        /// RecordListGridViewViewModel sorts rows by the string "ApproximateSize", so renaming this
        /// property breaks that sort. Changing the value does not by itself reorder the grid; the
        /// parent's RefreshViewSafe applies the sort again.
        /// </summary>
        public long ApproximateSize 
        {
            get { return this.approximateSize; }
            set
            {
                if (this.approximateSize != value)
                {
                    this.approximateSize = value;

                    this.OnPropertyChanged("ApproximateSize");
                }
            }
        }

        public RecordListChapterGridViewViewModel RecordListChapterGridViewViewModel
        {
            get
            {
                return this.recordListChapterGridViewViewModel;
            }
            set 
            {
                if (this.recordListChapterGridViewViewModel != value)
                {
                    this.recordListChapterGridViewViewModel = value;

                    this.OnPropertyChanged("RecordListChapterGridViewViewModel");
                }
            }
        }

        public Visibility RecordListChapterGridViewViewModelVisibility
        {
            get { return this.recordListChapterGridViewViewModelVisibility; }
            set 
            {
                if (this.recordListChapterGridViewViewModelVisibility != value)
                {
                    this.recordListChapterGridViewViewModelVisibility = value;

                    this.OnPropertyChanged("RecordListChapterGridViewViewModelVisibility");
                }
            }
        }

        public ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models.LibraryRecordModel LibraryRecordModel
        {
            get { return this.libraryRecordModel; }
            // Unlike the other setters, this one stores the value without calling
            // OnPropertyChanged, so a view bound to it is not told about a new record.
            set
            {
                if (this.libraryRecordModel != value)
                {
                    this.libraryRecordModel = value;
                }
            }
        }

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
        /// Fields are written directly, so no notifications are raised during construction. A new
        /// row starts with its select option enabled, its chapter grid collapsed, IsChecked null
        /// and Progress 0.
        /// </summary>
        public RecordListGridItemViewViewModel()
        {
            this.isSelectOptionEnabled = true;
            this.recordListChapterGridViewViewModelVisibility = System.Windows.Visibility.Collapsed;
        }
    }
}
