/*
 * Backs one row of a chapter file status grid: a title, a message and an error message (each
 * message with its own Visibility), plus the list type and the file status model the row stands
 * for. Each setter raises a property change only when the value differs. Strings and enums are
 * compared by value, and the model by reference. The constructor starts both Visibility fields as
 * Collapsed, while recordListType starts at the enum's zero value.
 */
#region

using System.Windows;

using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

#endregion

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    internal class RecordListChapterFileStatusGridItemViewViewModel : ViewModelBase
    {
        private string titl;
        private string message;
        private Visibility messageVisibility;
        private string errorMessage;
        private Visibility errorMessageVisibility;
        private RecordListTypes recordListType;
        private LibraryChapterFileStatusModel libraryChapterFileStatusModel;

        public string Title
        {
            get
            {
                return titl;
            }
            set
            {
                // titl backs Title. The string != operator compares contents, so setting an equal
                // string held in a different instance raises no change.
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

        public LibraryChapterFileStatusModel LibraryChapterFileStatusModel
        {
            get
            {
                return libraryChapterFileStatusModel;
            }
            set
            {
                // Reference comparison means that assigning a different model object with equal
                // contents still raises a change, while assigning the same object again raises
                // none.
                if (!ReferenceEquals(libraryChapterFileStatusModel, value))
                {
                    libraryChapterFileStatusModel = value;
                    OnPropertyChanged("LibraryChapterFileStatusModel");
                }
            }
        }

        /// <summary>
        /// Visibility.Visible is the enum's zero value, so without these two lines both messages
        /// would start as Visible. The fields are written directly, so construction raises no
        /// property change.
        /// </summary>
        public RecordListChapterFileStatusGridItemViewViewModel()
        {
            messageVisibility = Visibility.Collapsed;
            errorMessageVisibility = Visibility.Collapsed;
        }
    }
}
