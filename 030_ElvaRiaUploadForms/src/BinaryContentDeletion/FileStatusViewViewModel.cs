/*
 * Bindable state for one file entry: its error message, a visibility value and the FileStatusModel
 * it mirrors; setters notify only on real changes.
 */
using System;
using System.Windows;
using ElvaRia.Upload.Forms.ViewModels;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal class FileStatusViewViewModel : ViewModelBase
    {
        #region Data
        /// <summary>
        /// Not set by the controller, so it keeps the default Visibility value, Visible, unless
        /// other code assigns it.
        /// </summary>
        Visibility modelVisibility;
        String errorMessage;
        FileStatusModel fileStatusModel;
        #endregion
        
        #region Properties
        public Visibility ModelVisibility
        {
            get { return modelVisibility; }
            set
            {
                if (this.modelVisibility != value)
                {
                    this.modelVisibility = value;
                    OnPropertyChanged("ModelVisibility");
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
        
        public FileStatusModel FileStatusModel
        {
            get { return fileStatusModel; }
            set
            {
                // Compared by reference; the controller sets it at creation so code holding the
                // view model can reach the source model.
                if (!Object.ReferenceEquals(this.fileStatusModel, value))
                {
                    this.fileStatusModel = value;
                    OnPropertyChanged("FileStatusModel");
                }
            }
        }
        #endregion
    }
}
