/*
 * Bindable state for one chapter: its id, title and number as display strings, a success flag, an
 * error message with its own visibility, and a list of file-status view models with a visibility
 * that decides whether the list shows. It also keeps the ChapterModel it was built from, so code
 * that holds the view model can reach its source. ChapterViewViewModelController fills these
 * properties and keeps them updated; every setter notifies only on a real change.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows;
using ElvaRia.Upload.Forms.ViewModels;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal class ChapterViewViewModel : ViewModelBase
    {
        #region Data
        String id;
        String title;
        /// <summary>
        /// Held as text; the controller fills it from the model's number with ToString.
        /// </summary>
        String number;
        Boolean successful;
        String errorMessage;
        /// <summary>
        /// Starts Collapsed in the constructor, and nothing shown here assigns it afterwards, so
        /// the error message stays hidden unless other code sets this.
        /// </summary>
        Visibility errorMessageVisibility;
        ObservableCollection<FileStatusViewViewModel> fileStatusViewViewModels;
        /// <summary>
        /// Starts Visible, but the controller recomputes it after each list change: Visible only
        /// when the chapter is not successful and at least one of its files has an error status.
        /// </summary>
        Visibility fileStatusViewViewModelsVisibility;
        ChapterModel chapterModel;
        #endregion
        
        #region Properties
        public String Id
        {
            get { return id; }
            set
            {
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

        public String Number
        {
            get { return number; }
            set
            {
                if (this.number != value)
                {
                    this.number = value;
                    OnPropertyChanged("Number");
                }
            }
        }

        public Boolean Successful
        {
            get { return successful; }
            set
            {
                if (this.successful != value)
                {
                    this.successful = value;
                    OnPropertyChanged("Successful");
                }
            }
        }

        public String ErrorMessage
        {
            get { return errorMessage; }
            set
            {
                if (this.errorMessage != value)
                {
                    this.errorMessage = value;
                    OnPropertyChanged("ErrorMessage");
                }
            }
        }

        public Visibility ErrorMessageVisibility
        {
            get { return errorMessageVisibility; }
            set
            {
                if (this.errorMessageVisibility != value)
                {
                    this.errorMessageVisibility = value;
                    OnPropertyChanged("ErrorMessageVisibility");
                }
            }
        }

        public ObservableCollection<FileStatusViewViewModel> FileStatusViewViewModels
        {
            get { return fileStatusViewViewModels; }
            set
            {
                if (!Object.ReferenceEquals(fileStatusViewViewModels, value))
                {
                    fileStatusViewViewModels = value;
                    OnPropertyChanged("FileStatusViewViewModels");
                }
            }
        }
        
        public Visibility FileStatusViewViewModelsVisibility
        {
            get { return fileStatusViewViewModelsVisibility; }
            set
            {
                if (this.fileStatusViewViewModelsVisibility != value)
                {
                    this.fileStatusViewViewModelsVisibility = value;
                    OnPropertyChanged("FileStatusViewViewModelsVisibility");
                }
            }
        }
        
        public ChapterModel ChapterModel
        {
            get { return chapterModel; }
            set
            {
                // Compared by reference, so two distinct models with equal contents still count as
                // a change and raise a notification.
                if (!Object.ReferenceEquals(this.chapterModel, value))
                {
                    this.chapterModel = value;
                    OnPropertyChanged("ChapterModel");
                }
            }
        }
        #endregion
        
        #region ChapterViewViewModel
        /// <summary>
        /// Fields are set directly, so construction raises no change notifications. The file list
        /// starts empty and is filled only by the controller as files gain an error status.
        /// </summary>
        public ChapterViewViewModel()
        {
            this.errorMessageVisibility = Visibility.Collapsed;
            this.fileStatusViewViewModels = new ObservableCollection<FileStatusViewViewModel>();
            this.fileStatusViewViewModelsVisibility = Visibility.Visible;
        }
        #endregion
    }
}
