/*
 * Groups RecordItemCollection instances and keeps ItemAvailable equal to whether any of them holds
 * at least one item. When a collection joins ItemCollections, its Items list gets a
 * CollectionChanged handler; the handler is removed when the collection leaves. This way, adds and
 * removals inside any member recompute the flag. Example: with one empty collection, ItemAvailable
 * is false; adding a RecordItem to it fires Items_CollectionChanged and sets the flag to true,
 * raising PropertyChanged.
 */
namespace ElvaRia.Library.DownloadService.Client
{
    using System;
    using System.Collections.ObjectModel;
    using System.Collections.Specialized;
    using System.ComponentModel;
    using System.Linq;

    /// <summary>
    /// RecordItemCollectionSet model class.
    /// </summary>
    public class RecordItemCollectionSet : INotifyPropertyChanged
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
        /// Gets or sets the value that indicates whether there is item in collection.
        /// </summary>
        public bool ItemAvailable
        {
            get
            {
                return this.itemAvailable;
            }
            set
            {
                if (this.itemAvailable != value)
                {
                    this.itemAvailable = value;
                    this.OnPropertyChanged("ItemAvailable");
                }
            }
        }

        /// <summary>
        /// Gets or sets the item collections.
        /// </summary>
        public ObservableCollection<RecordItemCollection> ItemCollections
        {
            get
            {
                return this.itemCollections;
            }
            set
            {
                if (this.itemCollections != value)
                {
                    this.itemCollections = value;
                    this.OnPropertyChanged("ItemCollections");
                }
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RecordItemCollectionSet"/> class.
        /// </summary>
        public RecordItemCollectionSet()
        {
            this.itemCollections = new ObservableCollection<RecordItemCollection>();
            // Subscribed in the constructor so collections added later get their Items hooked; the
            // set starts empty, with ItemAvailable false.
            this.itemCollections.CollectionChanged += new NotifyCollectionChangedEventHandler(itemCollections_CollectionChanged);
        }

        /// <summary>
        /// Returns true at the first collection with a non-empty Items list, and false for an empty
        /// set or one whose collections are all empty. Both callers pass this.
        /// </summary>
        private bool IsItemAvailable(RecordItemCollectionSet itemCollectionSet)
        {
            foreach (RecordItemCollection itemCollection in itemCollectionSet.ItemCollections)
            {
                if (itemCollection.Items.Count > 0)
                {
                    return true;
                }
            }

            return false;
        }

        private void itemCollections_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    foreach (RecordItemCollection collection in e.NewItems.Cast<RecordItemCollection>())
                    {
                        collection.Items.CollectionChanged += new NotifyCollectionChangedEventHandler(Items_CollectionChanged);
                    }
                    // goto default lets Add and Remove share the ItemAvailable recalculation after
                    // adjusting subscriptions; other actions only recalculate.
                    goto default;
                case NotifyCollectionChangedAction.Remove:
                    foreach (RecordItemCollection collection in e.OldItems.Cast<RecordItemCollection>())
                    {
                        // Removing a newly built delegate works because delegates with the same
                        // target and method compare equal.
                        collection.Items.CollectionChanged -= new NotifyCollectionChangedEventHandler(Items_CollectionChanged);
                    }
                    goto default;
                default:
                    // update ItemAvailable
                    this.ItemAvailable = IsItemAvailable(this);
                    break;
            }
        }

        /// <summary>
        /// Runs for any change in any hooked Items list and rescans every collection instead of
        /// tracking counts; ItemAvailable raises PropertyChanged only when the result flips.
        /// </summary>
        private void Items_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // update ItemAvailable
            this.ItemAvailable = IsItemAvailable(this);
        }

        #region Private fields
        private bool itemAvailable;
        private ObservableCollection<RecordItemCollection> itemCollections;
        #endregion
    }
}
