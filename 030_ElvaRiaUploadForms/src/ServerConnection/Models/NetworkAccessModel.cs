using System;

namespace ElvaRia.Upload.Forms.ServerConnection.Models
{
    /// <summary>
    /// Network access to the server: whether remote administration is allowed and the network
    /// paths it opens.
    /// </summary>
    internal class NetworkAccessModel : ServerModelBase
    {
        private Guid id;
        private bool remoteAdminAllowed;
        private NetworkPathsModel networkPathsModel;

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

        public NetworkAccessModel()
        {
            networkPathsModel = new NetworkPathsModel();
        }
    }
}
