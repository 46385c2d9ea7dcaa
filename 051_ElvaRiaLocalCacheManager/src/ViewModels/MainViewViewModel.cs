/*
 * Top-level view model for the main window, holding an error message, a notification message and
 * the main library content view model. It has no constructor, so all three are null until
 * assigned. Each setter raises PropertyChanged through ViewModelBase only when the reference
 * actually changes.
 */
namespace ElvaRia.LocalCache.Manager.ViewModels
{
    public class MainViewViewModel : ViewModelBase
    {

        #region Properties
        private MessageViewModel _errorMessageViewModel;
        public MessageViewModel ErrorMessageViewModel
        {
            get{return _errorMessageViewModel;}
            set{
                if(_errorMessageViewModel != value)
                {
                    _errorMessageViewModel =value;
                    OnPropertyChanged("ErrorMessageViewModel");
                }
            }
        }

        private MessageViewModel _notificationViewModel;
        public MessageViewModel NotificationViewModel
        {
            get { return _notificationViewModel; }
            set
            {
                if (_notificationViewModel != value)
                {
                    _notificationViewModel = value;
                    OnPropertyChanged("NotificationViewModel");
                }
            }
        }

        /// <summary>
        /// Swapping this reference replaces the whole content area, including its control panel and
        /// category tree, in one notification.
        /// </summary>
        private LibraryContentViewModel _mainLibraryContentViewModel;
        public LibraryContentViewModel MainLibraryContentViewModel
        {
            get { return _mainLibraryContentViewModel;}
            set {
                if (_mainLibraryContentViewModel != value)
                {
                    _mainLibraryContentViewModel = value;
                    OnPropertyChanged("MainLibraryContentViewModel");
                }
            }
        }
        #endregion Properties

    }
}
