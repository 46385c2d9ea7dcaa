/*
 * Holds the Id, ParentId and Title shared by categories, videos and chapters. Each setter stores
 * the value and raises PropertyChanged through ModelBase only when the new value differs from the
 * stored one, so assigning the same value again is silent.
 */
namespace ElvaRia.LocalCache.Manager.Models
{
    public abstract class LibraryBaseData : ModelBase
    {
        private int _id;
        private int _parentId;
        private string _title;

        public int Id
        {
            get { return _id; }
            set
            {
                if (_id != value)
                {
                    _id = value;
                    OnPropertyChanged("Id");
                }
            }
        }

        public int ParentId
        {
            get { return _parentId; }
            set
            {
                if (_parentId != value)
                {
                    _parentId = value;
                    OnPropertyChanged("ParentId");
                }
            }
        }

        public string Title
        {
            get { return _title; }
            set
            {
                // String inequality compares by value, so assigning equal text held in a different
                // instance raises nothing.
                if (_title != value)
                {
                    _title = value;
                    OnPropertyChanged("Title");
                }
            }
        }

        /// <summary>
        /// The constructor is protected, so only derived models such as LibraryCategory can be
        /// created.
        /// </summary>
        protected LibraryBaseData()
        {
        }
    }
}
