/*
 * Groups three path rows, each a NetworkPathViewViewModel: the database file, the binary directory
 * and the local cache directory. The group has one enable flag, and it is the object exposed by
 * NetworkAccessViewViewModel.NetworkPathsViewViewModel.
 */
namespace ElvaRia.Upload.Forms.ServerConnection.ViewModels
{
    internal class NetworkPathsViewViewModel : ViewModelBase
    {
        /// <summary>
        /// Group-wide enable flag. It is stored separately from each row's PathViewEnabled, and
        /// this class does not copy one value to the other.
        /// </summary>
        private bool pathsViewEnabled;

        public bool PathsViewEnabled
        {
            get
            {
                return this.pathsViewEnabled;
            }
            set
            {
                if (this.pathsViewEnabled != value)
                {
                    this.pathsViewEnabled = value;
                    this.OnPropertyChanged("PathsViewEnabled");
                }
            }
        }

        /// <summary>
        /// Row for the database file path. The three rows share one type, so the property a row is
        /// assigned to is what tells them apart.
        /// </summary>
        private NetworkPathViewViewModel databaseFilePathViewViewModel;

        public NetworkPathViewViewModel DatabaseFilePathViewViewModel
        {
            get
            {
                return this.databaseFilePathViewViewModel;
            }
            set
            {
                if (this.databaseFilePathViewViewModel != value)
                {
                    this.databaseFilePathViewViewModel = value;
                    this.OnPropertyChanged("DatabaseFilePathViewViewModel");
                }
            }
        }

        private NetworkPathViewViewModel binaryDirPathPathViewViewModel;

        public NetworkPathViewViewModel BinaryDirPathPathViewViewModel
        {
            get
            {
                return this.binaryDirPathPathViewViewModel;
            }
            set
            {
                if (this.binaryDirPathPathViewViewModel != value)
                {
                    this.binaryDirPathPathViewViewModel = value;
                    this.OnPropertyChanged("BinaryDirPathPathViewViewModel");
                }
            }
        }

        /// <summary>
        /// Row for the local cache directory; like the other two rows it is null until assigned,
        /// and a change is announced only when a different object is set.
        /// </summary>
        private NetworkPathViewViewModel localCacheDirPathPathViewViewModel;

        public NetworkPathViewViewModel LocalCacheDirPathPathViewViewModel
        {
            get
            {
                return this.localCacheDirPathPathViewViewModel;
            }
            set
            {
                if (this.localCacheDirPathPathViewViewModel != value)
                {
                    this.localCacheDirPathPathViewViewModel = value;
                    this.OnPropertyChanged("LocalCacheDirPathPathViewViewModel");
                }
            }
        }
    }
}
