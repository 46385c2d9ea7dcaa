/*
 * Holds the button label and enabled flag for the sync command. Both setters notify only on a
 * change, and the enabled flag stays false until the controller first sets it.
 */
namespace ElvaRia.Upload.Accelerate.Wpf.ViewModels
{
    internal class LibrarySyncCommandViewModel : LibraryViewModel
    {
        private string text;
        public string Text
        {
            get { return text; }
            set
            {
                if (text != value)
                {
                    text = value;
                    OnPropertyChanged("Text");
                }
            }
        }

        private bool canExecuteCommand;
        public bool CanExecuteCommand
        {
            get { return canExecuteCommand; }
            set
            {
                if (canExecuteCommand != value)
                {
                    canExecuteCommand = value;
                    OnPropertyChanged("CanExecuteCommand");
                }
            }
        }
    }
}
