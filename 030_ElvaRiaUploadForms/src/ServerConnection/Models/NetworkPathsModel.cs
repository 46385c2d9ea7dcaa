using System.Collections.ObjectModel;

namespace ElvaRia.Upload.Forms.ServerConnection.Models
{
    /// <summary>
    /// The server's three network paths and whether they can be edited (they can while remote
    /// administration is allowed).
    /// </summary>
    internal class NetworkPathsModel : ModelBase
    {
        private bool networkPathsEnabled;
        private ObservableCollection<NetworkPathModel> networkPathModels;

        public bool NetworkPathsEnabled
        {
            get { return networkPathsEnabled; }
            set
            {
                if (networkPathsEnabled != value)
                {
                    networkPathsEnabled = value;
                    OnPropertyChanged("NetworkPathsEnabled");
                }
            }
        }

        public ObservableCollection<NetworkPathModel> NetworkPathModels
        {
            get { return networkPathModels; }
            set
            {
                if (!ReferenceEquals(networkPathModels, value))
                {
                    networkPathModels = value;
                    OnPropertyChanged("NetworkPathModels");
                }
            }
        }

        public NetworkPathsModel()
        {
            networkPathModels = new ObservableCollection<NetworkPathModel>();
        }
    }
}
