/*
 * Root view model of the server connection dialog, pairing the connection section with the control
 * panel. Each property raises a change notice only when it is replaced by a different object, so
 * either section can be swapped after binding.
 */
namespace ElvaRia.Upload.Forms.ServerConnection.ViewModels
{
    internal class MainViewViewModel : ViewModelBase
    {
        private ServerConnectionViewViewModel serverConnectionViewViewModel;

        public ServerConnectionViewViewModel ServerConnectionViewViewModel
        {
            get
            {
                return this.serverConnectionViewViewModel;
            }
            set
            {
                // Both setters compare with != before storing, so assigning the current object
                // again raises no notification.
                if (this.serverConnectionViewViewModel != value)
                {
                    this.serverConnectionViewViewModel = value;
                    this.OnPropertyChanged("ServerConnectionViewViewModel");
                }
            }
        }

        private MainControlPanelViewViewModel mainControlPanelViewViewModel;

        public MainControlPanelViewViewModel MainControlPanelViewViewModel
        {
            get
            {
                return this.mainControlPanelViewViewModel;
            }
            set
            {
                if (this.mainControlPanelViewViewModel != value)
                {
                    this.mainControlPanelViewViewModel = value;
                    this.OnPropertyChanged("MainControlPanelViewViewModel");
                }
            }
        }

        
    }
}
