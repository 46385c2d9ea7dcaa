/*
 * Holds a single message text and raises "Message" when it changes, through ModelBase's gated
 * notification.
 */
namespace ElvaRia.LocalCache.Manager.Models
{
    internal class NotificationMessage : ModelBase
    {
        private string _message;

        public string Message
        {
            get { return _message; }
            set
            {
                if (_message != value)
                {
                    _message = value;
                    OnPropertyChanged("Message");
                }
            }
        }
    }
}
