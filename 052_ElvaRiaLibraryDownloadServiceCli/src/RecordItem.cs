/*
 * Bindable view model for one record in the download list. Each property keeps a private field and
 * raises PropertyChanged with its own name when a setter stores a different value, so assigning an
 * equal value raises nothing. RecordItemCollectionModelController refreshes RecordContent,
 * RequesterMessage and TotalRequest on each poll for items it already holds.
 */
namespace ElvaRia.Library.DownloadService.Client
{
    using System;
    using System.ComponentModel;

    /// <summary>
    /// Represents a record item.
    /// </summary>
    public class RecordItem : INotifyPropertyChanged
    {
        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Handlers run on whichever thread sets the property; when the controller updates an item
        /// from its timer callback, that is a thread-pool thread.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (this.PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #endregion

        /// <summary>
        /// Gets or sets the presentation id.
        /// </summary>
        public string RemoteId
        {
            get
            {
                return this.remoteId;
            }
            // The controller checks RemoteId before accepting a new item: archived sessions and
            // uploaded files need a non-empty value, and presentations need a positive integer.
            set
            {
                if (this.remoteId != value)
                {
                    this.remoteId = value;
                    // The name passed here must match the property name exactly, or bound views
                    // won't refresh.
                    this.OnPropertyChanged("RemoteId");
                }
            }
        }

        /// <summary>
        /// Gets or sets the series name.
        /// </summary>
        public string SeriesName
        {
            get
            {
                return this.seriesName;
            }
            set
            {
                if (this.seriesName != value)
                {
                    this.seriesName = value;
                    this.OnPropertyChanged("SeriesName");
                }
            }
        }

        /// <summary>
        /// Gets or sets the title.
        /// </summary>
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

        /// <summary>
        /// Gets or sets the description.
        /// </summary>
        public string Description
        {
            get
            {
                return this.description;
            }
            set
            {
                if (this.description != value)
                {
                    this.description = value;
                    this.OnPropertyChanged("Description");
                }
            }
        }

        /// <summary>
        /// Gets or sets the cover image URI.
        /// </summary>
        public Uri CoverImageUri
        {
            get
            {
                return this.coverImageUri;
            }
            set
            {
                // Uri overloads != to compare values, so assigning an equal but separate Uri
                // instance raises no event.
                if (this.coverImageUri != value)
                {
                    this.coverImageUri = value;
                    this.OnPropertyChanged("CoverImageUri");
                }
            }
        }

        /// <summary>
        /// Gets or sets the status.
        /// </summary>
        public RecordItemProgress RecordProcessProgress
        {
            get
            {
                return this.recordProcessProgress;
            }
            set
            {
                // RecordItemProgress defines no equality operator, so this compares references,
                // and a fresh instance with identical values still raises the event. The
                // controller reads its Status when the item leaves the list.
                if (this.recordProcessProgress != value)
                {
                    this.recordProcessProgress = value;
                    this.OnPropertyChanged("RecordProcessProgress");
                }
            }
        }

        /// <summary>
        /// Gets or sets the requester.
        /// </summary>
        public Person Requester
        {
            get
            {
                return this.requester;
            }
            set
            {
                if (this.requester != value)
                {
                    this.requester = value;
                    this.OnPropertyChanged("Requester");
                }
            }
        }

        /// <summary>
        /// Gets or sets the name of the product.
        /// </summary>
        /// <value>
        /// The name of the product.
        /// </value>
        public string ProductName
        {
            get
            {
                return this._productName;
            }
            set
            {
                if (this._productName != value)
                {
                    this._productName = value;
                    this.OnPropertyChanged("ProductName");
                }
            }
        }

        /// <summary>
        /// The service record behind this item. The controller replaces it on each poll and derives
        /// the item's lookup key from its ProductType and RemoteId through GetKey.
        /// </summary>
        public RecordContent RecordContent
        {
            get
            {
                return recordContent;
            }
            set
            {
                if (recordContent != value)
                {
                    recordContent = value;
                    OnPropertyChanged("RecordContent");
                }
            }
        }

        /// <summary>
        /// Copied from the record's Message when the controller refreshes an existing item.
        /// </summary>
        public string RequesterMessage
        {
            get
            {
                return this._requesterMessage;
            }
            set
            {
                if (this._requesterMessage != value)
                {
                    this._requesterMessage = value;
                    this.OnPropertyChanged("RequesterMessage");
                }
            }
        }

        /// <summary>
        /// Set by the controller to the record's Transactions count on refresh; being an int, it is
        /// compared by value.
        /// </summary>
        public int TotalRequest
        {
            get
            {
                return this._totalRequest;
            }
            set
            {
                if (this._totalRequest != value)
                {
                    this._totalRequest = value;
                    this.OnPropertyChanged("TotalRequest");
                }
            }
        }

        /// <summary>
        /// DateTime equality compares ticks only, so a value that differs only in Kind counts as
        /// equal and raises nothing.
        /// </summary>
        public DateTime CreationTime
        {
            get
            {
                return this._creationTime;
            }
            set
            {
                if (this._creationTime != value)
                {
                    this._creationTime = value;
                    this.OnPropertyChanged("CreationTime");
                }
            }
        }

        #region Private fields

        /// <summary>
        /// Backing fields start as null, zero or DateTime.MinValue until a setter assigns them; the
        /// setters are this class's only writers, which keeps notification consistent.
        /// </summary>
        private string remoteId;
        private string seriesName;
        private string title;
        private string description;
        private Uri coverImageUri;
        private RecordItemProgress recordProcessProgress;
        private Person requester;
        private string _productName;
        private RecordContent recordContent;
        private string _requesterMessage;
        private int _totalRequest;
        private DateTime _creationTime;
        #endregion

    }
}
