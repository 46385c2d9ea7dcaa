/*
 * Abstract base for chapter and record models. It gives each an Id, a ParentId and a Title that
 * raise PropertyChanged through ModelBase only when a value actually changes.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    internal abstract class LibraryDataModel : ModelBase
    {
        protected LibraryDataModel()
        {
        }

        public int Id
        {
            get
            {
                return this.id;
            }
            set
            {
                // Assigning the current value raises nothing, so listeners only see real changes.
                if (this.id != value)
                {
                    this.id = value;
                    this.OnPropertyChanged("Id");
                }
            }
        }

        public int ParentId
        {
            get
            {
                return this.parentId;
            }
            set
            {
                if (this.parentId != value)
                {
                    this.parentId = value;
                    this.OnPropertyChanged("ParentId");
                }
            }
        }

        public string Title
        {
            get
            {
                return this.title;
            }
            set
            {
                // String inequality compares text, so an equal title from another instance raises
                // no event.
                if (this.title != value)
                {
                    this.title = value;
                    this.OnPropertyChanged("Title");
                }
            }
        }

        private int id;
        private int parentId;
        private string title;
    }
}
