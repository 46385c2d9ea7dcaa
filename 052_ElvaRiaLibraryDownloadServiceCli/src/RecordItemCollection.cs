/*
 * Holds one observable list of RecordItem objects plus a type tag, raising PropertyChanged when
 * either is replaced. The constructor creates an empty list, so Items is not null unless a caller
 * assigns null.
 */
namespace ElvaRia.Library.DownloadService.Client
{
    using System.Collections.ObjectModel;
    using System.ComponentModel;

    public class RecordItemCollection : INotifyPropertyChanged
    {
        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (this.PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #endregion

        /// <summary>
        /// Gets or sets the type of item that stores in this item collection.
        /// </summary>
        public RecordItemCollectionTypes ItemType
        {
            get
            {
                return this.itemType;
            }
            set
            {
                if (this.itemType != value)
                {
                    this.itemType = value;
                    this.OnPropertyChanged("ItemType");
                }
            }
        }

        /// <summary>
        /// Gets or sets the item collection.
        /// </summary>
        public ObservableCollection<RecordItem> Items
        {
            get
            {
                // The lock covers only reading or swapping the Items reference. Adding or removing
                // items is not guarded by it; the model controller uses its own access lock for
                // that.
                lock (this._accessLocker)
                {
                    return items;
                }
            }
            set
            {
                lock (this._accessLocker)
                {
                    if (this.items != value)
                    {
                        this.items = value;
                        // PropertyChanged is raised inside the lock; a handler on the same thread
                        // can read Items again because Monitor locks are reentrant.
                        this.OnPropertyChanged("Items");
                    }
                }
            }
        }

        public RecordItemCollection()
        {
            this._accessLocker = new object();
            this.items = new ObservableCollection<RecordItem>();
        }

        #region Private fields

        /// <summary>
        /// Private lock object created in the constructor and never handed out.
        /// </summary>
        private object _accessLocker;
        private RecordItemCollectionTypes itemType;
        private ObservableCollection<RecordItem> items;

        #endregion

    }
}
