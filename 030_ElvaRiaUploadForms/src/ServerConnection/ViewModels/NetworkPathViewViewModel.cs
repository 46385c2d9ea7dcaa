/*
 * Describes one path row: an enable flag, a title, a path input held in an
 * InputWithValidationViewViewModel, a browse button with its own visibility, and a button for
 * creating a network share. NetworkPathsViewViewModel holds three instances of it. Each setter
 * stores and notifies only when the value differs from the current one.
 */
namespace ElvaRia.Upload.Forms.ServerConnection.ViewModels
{
    using System.Windows;
    using ElvaRia.Upload.Forms.ViewModels;

    internal class NetworkPathViewViewModel : ViewModelBase
    {
        /// <summary>
        /// Enable flag for this row alone; the parent NetworkPathsViewViewModel keeps a separate
        /// PathsViewEnabled flag for the whole group.
        /// </summary>
        private bool pathViewEnabled;

        public bool PathViewEnabled
        {
            get
            {
                return this.pathViewEnabled;
            }
            set
            {
                if (this.pathViewEnabled != value)
                {
                    this.pathViewEnabled = value;
                    this.OnPropertyChanged("PathViewEnabled");
                }
            }
        }

        private string pathNameTitle;

        public string PathNameTitle
        {
            get
            {
                return this.pathNameTitle;
            }
            set
            {
                if (this.pathNameTitle != value)
                {
                    this.pathNameTitle = value;
                    this.OnPropertyChanged("PathNameTitle");
                }
            }
        }

        /// <summary>
        /// The path text and its validation state live in this nested view model, not in a string
        /// field here.
        /// </summary>
        private InputWithValidationViewViewModel pathViewViewModel;

        public InputWithValidationViewViewModel PathViewViewModel
        {
            get
            {
                return this.pathViewViewModel;
            }
            set
            {
                if (this.pathViewViewModel != value)
                {
                    this.pathViewViewModel = value;
                    this.OnPropertyChanged("PathViewViewModel");
                }
            }
        }

        /// <summary>
        /// Browse button. Its visibility is kept apart in PathBrowseViewVisibility, so the button
        /// can be hidden while its view model stays assigned.
        /// </summary>
        private ButtonViewModel pathBrowseViewViewModel;

        public ButtonViewModel PathBrowseViewViewModel
        {
            get
            {
                return this.pathBrowseViewViewModel;
            }
            set
            {
                if (this.pathBrowseViewViewModel != value)
                {
                    this.pathBrowseViewViewModel = value;
                    this.OnPropertyChanged("PathBrowseViewViewModel");
                }
            }
        }

        /// <summary>
        /// Second button of the row, kept as its own view model next to the browse button.
        /// </summary>
        private ButtonViewModel createNetworkShareViewViewModel;

        public ButtonViewModel CreateNetworkShareViewViewModel
        {
            get
            {
                return this.createNetworkShareViewViewModel;
            }
            set
            {
                if (this.createNetworkShareViewViewModel != value)
                {
                    this.createNetworkShareViewViewModel = value;
                    this.OnPropertyChanged("CreateNetworkShareViewViewModel");
                }
            }
        }

        /// <summary>
        /// Starts as Visibility.Visible, the enum's default value, until a caller changes it.
        /// </summary>
        private Visibility pathBrowseViewVisibility;

        public Visibility PathBrowseViewVisibility
        {
            get
            {
                return this.pathBrowseViewVisibility;
            }
            set
            {
                if (this.pathBrowseViewVisibility != value)
                {
                    this.pathBrowseViewVisibility = value;
                    this.OnPropertyChanged("PathBrowseViewVisibility");
                }
            }
        }
    }
}
