/*
 * Holds the state bound to the record list's message area: the message text, the stop button's
 * view model and whether that button is shown. Setters call OnPropertyChanged with the property's
 * name only on an actual change.
 */
using ElvaRia.Upload.Forms.ViewModels;
using System.Windows;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    internal class RecordListControlMessageViewViewModel : ViewModelBase
    {
        private string recordListMessage;
        private Forms.ViewModels.ButtonViewModel stopCommandViewViewModel;
        private System.Windows.Visibility stopCommandViewViewModelVisibility;

        public string RecordListMessage
        {
            get { return this.recordListMessage; }
            set 
            {
                if (this.recordListMessage != value)
                {
                    this.recordListMessage = value;

                    this.OnPropertyChanged("RecordListMessage");
                }
            }
        }

        public Forms.ViewModels.ButtonViewModel StopCommandViewViewModel
        {
            get
            {
                return this.stopCommandViewViewModel;
            }
            set
            {
                if (this.stopCommandViewViewModel != value)
                {
                    this.stopCommandViewViewModel = value;

                    this.OnPropertyChanged("StopCommandViewViewModel");
                }
            }
        }

        public System.Windows.Visibility StopCommandViewViewModelVisibility
        {
            get { return this.stopCommandViewViewModelVisibility; }
            set
            {
                // Visibility is an enum, so this is a value comparison; setting Visible again on a
                // button that is already visible raises nothing.
                if (this.stopCommandViewViewModelVisibility != value)
                {
                    this.stopCommandViewViewModelVisibility = value;

                    this.OnPropertyChanged("StopCommandViewViewModelVisibility");
                }
            }
        }

        /// <summary>
        /// Writes the field directly rather than through the property, so no change notification is
        /// raised while the object is being built. The stop button starts out Visible.
        /// </summary>
        public RecordListControlMessageViewViewModel()
        {
            this.stopCommandViewViewModelVisibility = System.Windows.Visibility.Visible;
        }
    }
}
