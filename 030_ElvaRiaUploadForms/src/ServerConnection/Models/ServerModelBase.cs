namespace ElvaRia.Upload.Forms.ServerConnection.Models
{
    /// <summary>
    /// A model of the server connection dialog: whether this machine is the server, and whether its
    /// values are saved (Synchronized, true until the user changes one).
    /// </summary>
    internal abstract class ServerModelBase : ModelBase
    {
        private bool localServer;
        private bool synchronized = true;

        public bool LocalServer
        {
            get { return localServer; }
            set
            {
                if (localServer != value)
                {
                    localServer = value;
                    OnPropertyChanged("LocalServer");
                }
            }
        }

        public bool Synchronized
        {
            get { return synchronized; }
            set
            {
                if (synchronized != value)
                {
                    synchronized = value;
                    OnPropertyChanged("Synchronized");
                }
            }
        }
    }
}
