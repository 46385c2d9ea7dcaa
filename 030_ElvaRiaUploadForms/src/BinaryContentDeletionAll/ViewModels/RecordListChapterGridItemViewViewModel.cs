/*
 * Backs one chapter row. It holds a title, a message and an error message with their Visibility
 * values, a progress value with its own Visibility, a nested file status grid with its Visibility,
 * and the list type and chapter model the row stands for. Each setter raises a property change
 * only when the value differs, comparing strings, numbers and enums by value and the nested grid
 * and model by reference. Nothing here links the nested grid or its Visibility to the other
 * fields; callers set each one.
 */
#region

using System.Windows;

using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

#endregion

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    internal class RecordListChapterGridItemViewViewModel : ViewModelBase
    {
        private string titl;
        private string message;
        private Visibility messageVisibility;
        private string errorMessage;
        private Visibility errorMessageVisibility;
        /// <summary>
        /// progress starts at 0. The setter uses double !=, so every differing value raises a
        /// notification, and assigning NaN raises one every time because NaN never equals itself.
        /// </summary>
        private double progress;
        /// <summary>
        /// Unlike the other Visibility fields, progressVisibility is not set in the constructor. It
        /// therefore starts as Visible, the enum's zero value, and stays that way until a caller
        /// changes it.
        /// </summary>
        private Visibility progressVisibility;
        private RecordListChapterFileStatusGridViewViewModel recordListChapterFileStatusGridViewViewModel;
        private Visibility recordListChapterFileStatusGridViewViewModelVisibility;
        private RecordListTypes recordListType;
        private LibraryChapterModel libraryChapterModel;

        public string Title
        {
            get
            {
                return titl;
            }
            set
            {
                if (titl != value)
                {
                    titl = value;
                    OnPropertyChanged("Title");
                }
            }
        }

        public string Message
        {
            get
            {
                return message;
            }
            set
            {
                if (message != value)
                {
                    message = value;
                    OnPropertyChanged("Message");
                }
            }
        }

        public Visibility MessageVisibility
        {
            get
            {
                return messageVisibility;
            }
            set
            {
                if (messageVisibility != value)
                {
                    messageVisibility = value;
                    OnPropertyChanged("MessageVisibility");
                }
            }
        }

        public string ErrorMessage
        {
            get
            {
                return errorMessage;
            }
            set
            {
                if (errorMessage != value)
                {
                    errorMessage = value;
                    OnPropertyChanged("ErrorMessage");
                }
            }
        }

        public Visibility ErrorMessageVisibility
        {
            get
            {
                return errorMessageVisibility;
            }
            set
            {
                if (errorMessageVisibility != value)
                {
                    errorMessageVisibility = value;
                    OnPropertyChanged("ErrorMessageVisibility");
                }
            }
        }

        public double Progress
        {
            get
            {
                return progress;
            }
            set
            {
                if (progress != value)
                {
                    progress = value;
                    OnPropertyChanged("Progress");
                }
            }
        }

        public Visibility ProgressVisibility
        {
            get
            {
                return progressVisibility;
            }
            set
            {
                if (progressVisibility != value)
                {
                    progressVisibility = value;
                    OnPropertyChanged("ProgressVisibility");
                }
            }
        }

        /// <summary>
        /// The nested grid starts as null because nothing here creates it. Code that reads it must
        /// allow for null until a caller assigns one.
        /// </summary>
        public RecordListChapterFileStatusGridViewViewModel RecordListChapterFileStatusGridViewViewModel
        {
            get
            {
                return recordListChapterFileStatusGridViewViewModel;
            }
            set
            {
                if (!ReferenceEquals(recordListChapterFileStatusGridViewViewModel, value))
                {
                    recordListChapterFileStatusGridViewViewModel = value;
                    OnPropertyChanged("RecordListChapterFileStatusGridViewViewModel");
                }
            }
        }

        /// <summary>
        /// This starts as Collapsed, so the nested grid stays hidden even after one is assigned,
        /// until Visible is set here explicitly.
        /// </summary>
        public Visibility RecordListChapterFileStatusGridViewViewModelVisibility
        {
            get
            {
                return recordListChapterFileStatusGridViewViewModelVisibility;
            }
            set
            {
                if (recordListChapterFileStatusGridViewViewModelVisibility != value)
                {
                    recordListChapterFileStatusGridViewViewModelVisibility = value;
                    OnPropertyChanged("RecordListChapterFileStatusGridViewViewModelVisibility");
                }
            }
        }

        /// <summary>
        /// recordListType starts at the enum's zero value until a caller sets it.
        /// </summary>
        public RecordListTypes RecordListType
        {
            get
            {
                return recordListType;
            }
            set
            {
                if (recordListType != value)
                {
                    recordListType = value;
                    OnPropertyChanged("RecordListType");
                }
            }
        }

        /// <summary>
        /// Compared by reference, so a new model object with equal contents still raises a change.
        /// </summary>
        public LibraryChapterModel LibraryChapterModel
        {
            get
            {
                return libraryChapterModel;
            }
            set
            {
                if (!ReferenceEquals(libraryChapterModel, value))
                {
                    libraryChapterModel = value;
                    OnPropertyChanged("LibraryChapterModel");
                }
            }
        }

        /// <summary>
        /// Three of the four Visibility fields start as Collapsed. They are written to the fields
        /// directly, so construction raises no property change.
        /// </summary>
        public RecordListChapterGridItemViewViewModel()
        {
            messageVisibility = Visibility.Collapsed;
            errorMessageVisibility = Visibility.Collapsed;
            recordListChapterFileStatusGridViewViewModelVisibility = Visibility.Collapsed;
        }
    }
}
