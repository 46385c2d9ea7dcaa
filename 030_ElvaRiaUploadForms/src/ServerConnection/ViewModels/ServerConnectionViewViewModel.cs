/*
 * Joins the three parts of the connection view: server location, server status and network access.
 * It is itself held by MainViewViewModel.ServerConnectionViewViewModel. Each setter stores and
 * notifies only when handed a different object.
 */
namespace ElvaRia.Upload.Forms.ServerConnection.ViewModels
{
    internal class ServerConnectionViewViewModel : ViewModelBase
    {

        /// <summary>
        /// Location part of the view; null until assigned.
        /// </summary>
        private ServerLocationViewViewModel serverLocationViewViewModel;

        public ServerLocationViewViewModel ServerLocationViewViewModel
        {
            get
            {
                return this.serverLocationViewViewModel;
            }
            set
            {
                if (this.serverLocationViewViewModel != value)
                {
                    this.serverLocationViewViewModel = value;
                    this.OnPropertyChanged("ServerLocationViewViewModel");
                }
            }
        }

        /// <summary>
        /// Status part, whose own properties hold the ping and online status lines and the refresh
        /// button.
        /// </summary>
        private ServerStatusViewViewModel serverStatusViewViewModel;

        public ServerStatusViewViewModel ServerStatusViewViewModel
        {
            get
            {
                return this.serverStatusViewViewModel;
            }
            set
            {
                if (this.serverStatusViewViewModel != value)
                {
                    this.serverStatusViewViewModel = value;
                    this.OnPropertyChanged("ServerStatusViewViewModel");
                }
            }
        }

        /// <summary>
        /// Network access part, which in turn holds the group of network path rows.
        /// </summary>
        private NetworkAccessViewViewModel networkAccessViewViewModel;

        public NetworkAccessViewViewModel NetworkAccessViewViewModel
        {
            get
            {
                return this.networkAccessViewViewModel;
            }
            set
            {
                if (this.networkAccessViewViewModel != value)
                {
                    this.networkAccessViewViewModel = value;
                    this.OnPropertyChanged("NetworkAccessViewViewModel");
                }
            }
        }
    }
}
