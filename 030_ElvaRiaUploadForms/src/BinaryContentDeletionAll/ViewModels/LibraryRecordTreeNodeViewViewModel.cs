using System.Windows;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    /// <summary>
    /// Record node in the deletion tree: besides the node state it shows the record's message, its
    /// error message and the removal progress.
    /// </summary>
    internal class LibraryRecordTreeNodeViewViewModel
        : LibraryTreeNodeViewViewModel
    {
        private string message;

        private string errorMessage;

        private double progress;

        private Visibility progressVisibility;

        public string Message
        {
            get
            {
                return this.message;
            }

            set
            {
                if (this.message != value)
                {
                    this.message = value;
                    this.OnPropertyChanged("Message");
                }
            }
        }

        public string ErrorMessage
        {
            get
            {
                return this.errorMessage;
            }

            set
            {
                if (this.errorMessage != value)
                {
                    this.errorMessage = value;
                    this.OnPropertyChanged("ErrorMessage");
                }
            }
        }

        public double Progress
        {
            get
            {
                return this.progress;
            }

            set
            {
                if (this.progress != value)
                {
                    this.progress = value;
                    this.OnPropertyChanged("Progress");
                }
            }
        }

        public Visibility ProgressVisibility
        {
            get
            {
                return this.progressVisibility;
            }

            set
            {
                if (this.progressVisibility != value)
                {
                    this.progressVisibility = value;
                    this.OnPropertyChanged("ProgressVisibility");
                }
            }
        }

        public LibraryRecordTreeNodeViewViewModel()
        {
            this.progressVisibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Like the category tag but starting with "2_", so records sort after the categories of
        /// the same parent: title " Grammar 1 " and id 7 give "2_Grammar 1_7".
        /// </summary>
        public override string GetSortingTag()
        {
            int id = this.LibraryDataModel == null ? 0 : this.LibraryDataModel.Id;
            var title = this.Title == null ? string.Empty : this.Title.Trim();

            return string.Format("{0}{1}_{2}", Models.Constants.SORTING_TAG_VIDEO_PREFIX, title, id);
        }
    }
}
