/*
 * Holds a text message and its Visibility for a bindable banner. Each setter stores the value and
 * raises a property change naming the property, but only when the value differs, so reassigning
 * the same string or Visibility raises nothing. messageVisibility starts as Visible, the zero
 * value of the enum.
 */
#region

using System.Windows;

#endregion

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    internal class MessageViewViewModel : ViewModelBase
    {
        private string message;
        private Visibility messageVisibility;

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
    }
}
