using System;

namespace ElvaRia.Upload.Forms.ServerConnection.Models
{
    /// <summary>
    /// One network path of the server (binary folder, database file or local cache folder): the
    /// path, its query state and error, and the access model it belongs to.
    /// </summary>
    internal class NetworkPathModel : ServerModelBase
    {
        private NetworkPathTypes networkPathType;
        private string path;
        private NetworkPathQueryingStatus networkPathStatus;
        private Exception error;
        private bool useDefaultPath;
        private NetworkAccessModel networkAccessModel;

        public NetworkPathTypes NetworkPathType
        {
            get { return networkPathType; }
            set
            {
                if (networkPathType != value)
                {
                    networkPathType = value;
                    OnPropertyChanged("NetworkPathType");
                }
            }
        }

        public string Path
        {
            get { return path; }
            set
            {
                if (path != value)
                {
                    path = value;
                    OnPropertyChanged("Path");
                }
            }
        }

        public NetworkPathQueryingStatus NetworkPathStatus
        {
            get { return networkPathStatus; }
            set
            {
                if (networkPathStatus != value)
                {
                    networkPathStatus = value;
                    OnPropertyChanged("NetworkPathStatus");
                }
            }
        }

        public Exception Error
        {
            get { return error; }
            set
            {
                if (!ReferenceEquals(error, value))
                {
                    error = value;
                    OnPropertyChanged("Error");
                }
            }
        }

        public bool UseDefaultPath
        {
            get { return useDefaultPath; }
            set
            {
                if (useDefaultPath != value)
                {
                    useDefaultPath = value;
                    OnPropertyChanged("UseDefaultPath");
                }
            }
        }

        public NetworkAccessModel NetworkAccessModel
        {
            get { return networkAccessModel; }
            set
            {
                if (!ReferenceEquals(networkAccessModel, value))
                {
                    networkAccessModel = value;
                    OnPropertyChanged("NetworkAccessModel");
                }
            }
        }
    }
}
