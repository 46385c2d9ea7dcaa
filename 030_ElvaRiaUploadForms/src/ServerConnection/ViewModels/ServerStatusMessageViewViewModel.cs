/*
 * Pairs a status message with an integer status code for one status line;
 * ServerStatusViewViewModel holds two of these, one for ping and one for online status.
 */
namespace ElvaRia.Upload.Forms.ServerConnection.ViewModels
{
    internal class ServerStatusMessageViewViewModel : ViewModelBase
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
        /// Starts at 0; this class defines no meaning for any code.
        /// </summary>
        private int statusCode;

        public int StatusCode
        {
            get
            {
                return this.statusCode;
            }
            set
            {
                if (this.statusCode != value)
                {
                    this.statusCode = value;
                    this.OnPropertyChanged("StatusCode");
                }
            }
        }

    }
}
