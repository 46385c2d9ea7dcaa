/*
 * Backs the network access section. It carries the section title, two description strings, the
 * remote administration flag, the visibility of the view for that flag, and the nested
 * NetworkPathsViewViewModel for the path rows. Every setter stores a new value only when it
 * differs from the current one and then calls OnPropertyChanged with the property's name, so
 * bindings are told only of real changes.
 */
namespace ElvaRia.Upload.Forms.ServerConnection.ViewModels
{
    using System.Windows;
    using ElvaRia.Upload.Forms.ViewModels;

    internal class NetworkAccessViewViewModel: ViewModelBase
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
        
        private string networkPathSectionDescription;

        public string NetworkPathSectionDescription
        {
            get
            {
                return this.networkPathSectionDescription;
            }
            set
            {
                if (this.networkPathSectionDescription != value)
                {
                    this.networkPathSectionDescription = value;
                    this.OnPropertyChanged("NetworkPathSectionDescription");
                }
            }
        }

        private string allowRemoteAdminOptionDescription;

        public string AllowRemoteAdminOptionDescription
        {
            get
            {
                return this.allowRemoteAdminOptionDescription;
            }
            set
            {
                if (this.allowRemoteAdminOptionDescription != value)
                {
                    this.allowRemoteAdminOptionDescription = value;
                    this.OnPropertyChanged("AllowRemoteAdminOptionDescription");
                }
            }
        }

        /// <summary>
        /// Boolean option for remote administration; it starts false, the default for bool, until a
        /// caller sets it.
        /// </summary>
        private bool remoteAdminAllowed;

        public bool RemoteAdminAllowed
        {
            get
            {
                return this.remoteAdminAllowed;
            }
            set
            {
                if (this.remoteAdminAllowed != value)
                {
                    this.remoteAdminAllowed = value;
                    this.OnPropertyChanged("RemoteAdminAllowed");
                }
            }
        }

        /// <summary>
        /// Decides whether the remote admin part of the view is shown; the constructor sets this
        /// field directly to Visible.
        /// </summary>
        private Visibility remoteAdminAllowedViewVisibility;

        public Visibility RemoteAdminAllowedViewVisibility
        {
            get
            {
                return this.remoteAdminAllowedViewVisibility;
            }
            set
            {
                if (this.remoteAdminAllowedViewVisibility != value)
                {
                    this.remoteAdminAllowedViewVisibility = value;
                    this.OnPropertyChanged("RemoteAdminAllowedViewVisibility");
                }
            }
        }

        /// <summary>
        /// Holds the nested paths view model, so this section and its path rows form one object
        /// graph under ServerConnectionViewViewModel.
        /// </summary>
        private NetworkPathsViewViewModel networkPathsViewViewModel;

        public NetworkPathsViewViewModel NetworkPathsViewViewModel
        {
            get
            {
                return this.networkPathsViewViewModel;
            }
            set
            {
                if (this.networkPathsViewViewModel != value)
                {
                    this.networkPathsViewViewModel = value;
                    this.OnPropertyChanged("NetworkPathsViewViewModel");
                }
            }
        }

        public NetworkAccessViewViewModel()
        {
            // Assigns the field rather than the property, so no change notification is raised
            // while the object is still being built.
            this.remoteAdminAllowedViewVisibility = Visibility.Visible;
        }


    }
}
