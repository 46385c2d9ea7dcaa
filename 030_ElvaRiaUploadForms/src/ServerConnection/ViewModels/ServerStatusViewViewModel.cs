/*
 * Backs the server status section: a title, two ServerStatusMessageViewViewModel lines for the
 * ping result and the online state, and a refresh button. Every setter compares the new value with
 * the current one and calls OnPropertyChanged only when they differ.
 */
namespace ElvaRia.Upload.Forms.ServerConnection.ViewModels
{
    using System.Windows;
    using ElvaRia.Upload.Forms.ViewModels;

    internal class ServerStatusViewViewModel : ViewModelBase
    {
        private string title;

        public string Title
        {
            get
            {
                return this.title;
            }
            set
            {
                if (this.title != value)
                {
                    this.title = value;
                    this.OnPropertyChanged("Title");
                }
            }
        }

        /// <summary>
        /// Status line for the ping result. It shares its type with the online line below, so each
        /// line keeps its own Message and StatusCode.
        /// </summary>
        private ServerStatusMessageViewViewModel serverPingStatusViewViewModel;

        public ServerStatusMessageViewViewModel ServerPingStatusViewViewModel
        {
            get
            {
                return this.serverPingStatusViewViewModel;
            }
            set
            {
                if (this.serverPingStatusViewViewModel != value)
                {
                    this.serverPingStatusViewViewModel = value;
                    this.OnPropertyChanged("ServerPingStatusViewViewModel");
                }
            }
        }

        /// <summary>
        /// Status line for whether the server is online. It is replaced here only as a whole
        /// object, so a change to its Message alone is reported by that object's own setter, not by
        /// this one.
        /// </summary>
        private ServerStatusMessageViewViewModel serverOnlineStatusViewViewModel;

        public ServerStatusMessageViewViewModel ServerOnlineStatusViewViewModel
        {
            get
            {
                return this.serverOnlineStatusViewViewModel;
            }
            set
            {
                if (this.serverOnlineStatusViewViewModel != value)
                {
                    this.serverOnlineStatusViewViewModel = value;
                    this.OnPropertyChanged("ServerOnlineStatusViewViewModel");
                }
            }
        }

        /// <summary>
        /// Refresh button view model; null until assigned.
        /// </summary>
        private ButtonViewModel refreshCommandViewViewModel;

        public ButtonViewModel RefreshCommandViewViewModel
        {
            get
            {
                return this.refreshCommandViewViewModel;
            }
            set
            {
                if (this.refreshCommandViewViewModel != value)
                {
                    this.refreshCommandViewViewModel = value;
                    this.OnPropertyChanged("RefreshCommandViewViewModel");
                }
            }
        }


    }
}
