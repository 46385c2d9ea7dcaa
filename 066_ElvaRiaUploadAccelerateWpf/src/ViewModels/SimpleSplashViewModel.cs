/*
 * Holds the message for the simple splash view, and raises PropertyChanged only when the text
 * changes.
 */
namespace ElvaRia.Upload.Accelerate.Wpf.ViewModels
{
    internal class SimpleSplashViewModel : LibraryViewModel
    {
        private string message;

        public string Message
        {
            get { return message; }
            set
            {
                if (message != value)
                {
                    message = value;
                    OnPropertyChanged("Message");
                }
            }
        }
    }
}
