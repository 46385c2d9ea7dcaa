using System;

namespace ElvaRia.Upload.Forms.ServerConnection.Models
{
    /// <summary>
    /// The library server the dialog connects to: its name and address, whether this machine is
    /// the server, the query state of the server and of its ping, and whether the values are
    /// saved (Synchronized).
    /// </summary>
    internal class ServerStatusModel : ServerModelBase
    {
        private Guid id;
        private string serverName;
        private string serverAddress;
        private ServerStatusQueryingStatus serverStatus;
        private ServerPingStatusModel serverPingStatusModel;

        public Guid Id
        {
            get { return id; }
            set
            {
                if (id != value)
                {
                    id = value;
                    OnPropertyChanged("Id");
                }
            }
        }

        public string ServerName
        {
            get { return serverName; }
            set
            {
                if (serverName != value)
                {
                    serverName = value;
                    OnPropertyChanged("ServerName");
                }
            }
        }

        public string ServerAddress
        {
            get { return serverAddress; }
            set
            {
                if (serverAddress != value)
                {
                    serverAddress = value;
                    OnPropertyChanged("ServerAddress");
                }
            }
        }

        public ServerStatusQueryingStatus ServerStatus
        {
            get { return serverStatus; }
            set
            {
                if (serverStatus != value)
                {
                    serverStatus = value;
                    OnPropertyChanged("ServerStatus");
                }
            }
        }

        public ServerPingStatusModel ServerPingStatusModel
        {
            get { return serverPingStatusModel; }
            set
            {
                if (!ReferenceEquals(serverPingStatusModel, value))
                {
                    serverPingStatusModel = value;
                    OnPropertyChanged("ServerPingStatusModel");
                }
            }
        }

        public ServerStatusModel()
        {
            serverPingStatusModel = new ServerPingStatusModel();
        }
    }
}
