/*
 * Carries a message text and a WPF Visibility for it, so a view can show or hide the message by
 * changing MessageVisibility instead of clearing Message.
 */
namespace ElvaRia.Upload.Forms.ServerConnection.ViewModels
{
    using System.Windows;
    using ElvaRia.Upload.Forms.ViewModels;

    internal class MessageViewViewModel : ViewModelBase
    {
        private string message;

        public string Message
        {
            get
            {
                return this.message;
            }
            set
            {
                if (this.message != value)
                {
                    this.message = value;
                    this.OnPropertyChanged("Message");
                }
            }
        }

        /// <summary>
        /// Starts at Visibility.Visible, the zero value of the enum, so a new instance shows its
        /// message until it is set to Hidden or Collapsed.
        /// </summary>
        private Visibility messageVisibility;

        public Visibility MessageVisibility
        {
            get
            {
                return this.messageVisibility;
            }
            set
            {
                if (this.messageVisibility != value)
                {
                    this.messageVisibility = value;
                    this.OnPropertyChanged("MessageVisibility");
                }
            }
        }
    }
}
