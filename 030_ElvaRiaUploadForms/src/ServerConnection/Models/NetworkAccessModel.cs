using System;

namespace ElvaRia.Upload.Forms.ServerConnection.Models
{
    /// <summary>
    /// Network access to the server: whether remote administration is allowed and the network
    /// paths it opens.
    /// </summary>
    internal class NetworkAccessModel : ModelBase
    {
        private Guid id;
        private bool localServer;
        private bool remoteAdminAllowed;
        private NetworkPathsModel networkPathsModel;
        private bool synchronized;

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

        public bool RemoteAdminAllowed
        {
            get { return remoteAdminAllowed; }
            set
            {
                if (remoteAdminAllowed != value)
                {
                    remoteAdminAllowed = value;
                    OnPropertyChanged("RemoteAdminAllowed");
                }
            }
        }

        public NetworkPathsModel NetworkPathsModel
        {
            get { return networkPathsModel; }
            set
            {
                if (!ReferenceEquals(networkPathsModel, value))
                {
                    networkPathsModel = value;
                    OnPropertyChanged("NetworkPathsModel");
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

        public NetworkAccessModel()
        {
            networkPathsModel = new NetworkPathsModel();
            synchronized = true;
        }
    }
}
