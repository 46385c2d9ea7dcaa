/*
 * Holds the bindable state of a record list control area: an error text for the selected node and,
 * for each of two sub-views (a command view and a message view), a child view model paired with a
 * Visibility value. Every setter compares the new value with the stored one, and only when they
 * differ does it store the value and pass the property's name to OnPropertyChanged, so assigning
 * an equal value stays silent. Nothing here links a visibility to its view model, so callers set
 * each pair independently.
 */
using System.Windows;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    internal class RecordListControlViewViewModel : ViewModelBase
    {
        /// <summary>
        /// Starts as an empty string rather than null, so first assigning string.Empty raises no
        /// notification, while assigning null does.
        /// </summary>
        private string selectedNodeErrorText = string.Empty;
        public string SelectedNodeErrorText
        {
            get
            {
                return this.selectedNodeErrorText;
            }
            set
            {
                if (this.selectedNodeErrorText != value)
                {
                    this.selectedNodeErrorText = value;
                    // The literal must match the property name exactly, or the name passed to
                    // OnPropertyChanged falls out of step with the property after a rename.
                    this.OnPropertyChanged("SelectedNodeErrorText");
                }
            }
        }

        /// <summary>
        /// Not initialized, so it holds Visibility.Visible (the enum's zero value) until set, and
        /// the same applies to the message view visibility below.
        /// </summary>
        private Visibility recordListControlCommandViewVisibility;
        public Visibility RecordListControlCommandViewVisibility
        {
            get
            {
                return this.recordListControlCommandViewVisibility;
            }
            set
            {
                if (this.recordListControlCommandViewVisibility != value)
                {
                    this.recordListControlCommandViewVisibility = value;
                    this.OnPropertyChanged("RecordListControlCommandViewVisibility");
                }
            }
        }

        private RecordListControlCommandViewViewModel recordListControlCommandViewViewModel;
        public RecordListControlCommandViewViewModel RecordListControlCommandViewViewModel
        {
            get
            {
                return this.recordListControlCommandViewViewModel;
            }
            set
            {
                // For a class type this compares references unless the type overloads ==, so a
                // different instance with equal contents still notifies.
                if (this.recordListControlCommandViewViewModel != value)
                {
                    this.recordListControlCommandViewViewModel = value;
                    this.OnPropertyChanged("RecordListControlCommandViewViewModel");
                }
            }
        }

        private Visibility recordListControlMessageViewVisibility;
        public Visibility RecordListControlMessageViewVisibility
        {
            get
            {
                return this.recordListControlMessageViewVisibility;
            }
            set
            {
                if (this.recordListControlMessageViewVisibility != value)
                {
                    this.recordListControlMessageViewVisibility = value;
                    this.OnPropertyChanged("RecordListControlMessageViewVisibility");
                }
            }
        }

        private RecordListControlMessageViewViewModel recordListControlMessageViewViewModel;
        public RecordListControlMessageViewViewModel RecordListControlMessageViewViewModel
        {
            get
            {
                return this.recordListControlMessageViewViewModel;
            }
            set
            {
                if (this.recordListControlMessageViewViewModel != value)
                {
                    this.recordListControlMessageViewViewModel = value;
                    this.OnPropertyChanged("RecordListControlMessageViewViewModel");
                }
            }
        }
    }
}
