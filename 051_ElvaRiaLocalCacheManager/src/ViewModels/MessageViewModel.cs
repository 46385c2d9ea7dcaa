/*
 * Bindable message text plus its Visibility, and each setter notifies only on an actual change.
 * messageVisibility starts at the enum default, Visible, so the message area shows until hidden,
 * even while the text is still null.
 */
using System.Windows;

namespace ElvaRia.LocalCache.Manager.ViewModels
{
    public class MessageViewModel : ViewModelBase
    {

        #region Properties

        private string message;
        public string Message
        {
            get { return message;}
            set {
                if(message != value)
                {
                    message = value;
                    OnPropertyChanged("Message");
                }
            }
        }

        private Visibility messageVisibility;
        public Visibility MessageVisibility
        {
            get{ 
                return messageVisibility;
            }
            set{
                if(messageVisibility != value)
                {
                    messageVisibility = value;
                    OnPropertyChanged("MessageVisibility");
                }
            }
        }
        #endregion Properties
    }
}
