/*
 * Groups three child view models for one input field: a message for invalid input, a progress
 * message and the text box holding the content. Each setter stores the new child and raises a
 * property-changed notification so bound views pick up the replacement.
 */
using ElvaRia.Upload.Forms.ViewModels;

namespace ElvaRia.Upload.Forms.ServerConnection.ViewModels
{
    internal class InputWithValidationViewViewModel : ViewModelBase
    {
        private MessageViewViewModel invalidMessageViewViewModel;
        public MessageViewViewModel InvalidMessageViewViewModel
        {
            get { return invalidMessageViewViewModel; }
            set {
                // Assigning a value equal to the current one raises no notification.
                if (invalidMessageViewViewModel != value)
                {
                    invalidMessageViewViewModel = value;
                    // The name string must match the property name exactly, or bound views will
                    // not refresh.
                    OnPropertyChanged("InvalidMessageViewViewModel");
                }
            }
        }

        private MessageViewViewModel progressMessageViewViewModel;
        public MessageViewViewModel ProgressMessageViewViewModel
        {
            get { return progressMessageViewViewModel; }
            set {
                if (progressMessageViewViewModel != value)
                {
                    progressMessageViewViewModel = value;
                    OnPropertyChanged("ProgressMessageViewViewModel");
                }
            }
        }

        private TextBoxViewModel contentViewViewModel;
        public TextBoxViewModel ContentViewViewModel
        {
            get { return contentViewViewModel; }
            set {
                if (contentViewViewModel != value)
                {
                    contentViewViewModel = value;
                    OnPropertyChanged("ContentViewViewModel");
                }
            }
        }
    }
}
