/*
 * Top-level view model for the main view, grouping an error message area, the main content and a
 * notification area. Each one can be swapped through a property that notifies bindings only when a
 * different instance is assigned.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    internal class MainViewViewModel
        : ViewModelBase
    {
        /// <summary>
        /// Errors and notifications use separate MessageViewViewModel instances, so each area is
        /// set and replaced independently.
        /// </summary>
        private MessageViewViewModel errorMessageViewViewModel;

        private MainContentViewViewModel mainContentViewViewModel;

        private MessageViewViewModel notificationViewViewModel;

        public MessageViewViewModel ErrorMessageViewViewModel
        {
            get
            {
                return this.errorMessageViewViewModel;
            }

            set
            {
                if (this.errorMessageViewViewModel != value)
                {
                    this.errorMessageViewViewModel = value;
                    this.OnPropertyChanged("ErrorMessageViewViewModel");
                }
            }
        }

        public MainContentViewViewModel MainContentViewViewModel
        {
            get
            {
                return this.mainContentViewViewModel;
            }

            set
            {
                if (this.mainContentViewViewModel != value)
                {
                    this.mainContentViewViewModel = value;
                    this.OnPropertyChanged("MainContentViewViewModel");
                }
            }
        }

        public MessageViewViewModel NotificationViewViewModel
        {
            get
            {
                return this.notificationViewViewModel;
            }

            set
            {
                if (this.notificationViewViewModel != value)
                {
                    this.notificationViewViewModel = value;
                    this.OnPropertyChanged("NotificationViewViewModel");
                }
            }
        }

        /// <summary>
        /// None of the three child view models is created here; all stay null until assigned, so
        /// bindings to them must handle null.
        /// </summary>
        public MainViewViewModel()
        {
        }
    }
}
