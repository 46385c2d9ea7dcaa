/*
 * Holds the single status message for file search and sync errors, and raises PropertyChanged only
 * when that message changes.
 */
namespace ElvaRia.Upload.Accelerate.Wpf.ViewModels
{
    internal class LibraryFileSearchViewModel : LibraryViewModel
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
