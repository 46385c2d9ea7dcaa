/*
 * Models a video with its selection, download and error flags, its tracking code and its chapters.
 * Setting TrackingCode also drives SyncOnline, which can't be set from outside. The constructor
 * creates the chapter collection and attaches a CollectionChanged handler to it.
 */
using System.Collections.ObjectModel;
using System.Collections.Specialized;

namespace ElvaRia.LocalCache.Manager.Models
{
    public class LibraryVideo : LibraryBaseData
    {
        /// <summary>
        /// SyncOnline follows TrackingCode: it is true exactly when the last assigned code is
        /// non-empty.
        /// </summary>
        private bool _syncOnline;
        private bool _downloaded;
        private bool _errorOut;
        private string _trackingCode;
        private bool? _selected;
        private bool _isVideoObject;
        private ObservableCollection<LibraryChapter> _libraryChapters;

        public bool SyncOnline
        {
            get { return _syncOnline; }
            // The private setter keeps SyncOnline from being set independently of TrackingCode.
            private set
            {
                if (_syncOnline != value)
                {
                    _syncOnline = value;
                    OnPropertyChanged("SyncOnline");
                }
            }
        }

        public bool Downloaded
        {
            get { return _downloaded; }
            set
            {
                if (_downloaded != value)
                {
                    _downloaded = value;
                    OnPropertyChanged("Downloaded");
                }
            }
        }

        public bool ErrorOut
        {
            get { return _errorOut; }
            set
            {
                if (_errorOut != value)
                {
                    _errorOut = value;
                    OnPropertyChanged("ErrorOut");
                }
            }
        }

        public string TrackingCode
        {
            get { return _trackingCode; }
            set
            {
                if (_trackingCode != value)
                {
                    _trackingCode = value;
                    OnPropertyChanged("TrackingCode");
                    // "TrackingCode" is raised before "SyncOnline". Changing between two non-empty
                    // codes, for example from "a" to "b", raises only "TrackingCode", because
                    // SyncOnline is already true.
                    if (string.IsNullOrEmpty(_trackingCode))
                        SyncOnline = false;
                    else
                        SyncOnline = true;
                }
            }
        }

        /// <summary>
        /// Three states: null, true or false. Only true makes the video count as selected in
        /// LibraryCategory.GetSelectedVideos.
        /// </summary>
        public bool? Selected
        {
            get { return _selected; }
            set
            {
                if (_selected != value)
                {
                    _selected = value;
                    OnPropertyChanged("Selected");
                }
            }
        }

        public bool IsVideoObject
        {
            get { return _isVideoObject; }
            set
            {
                if (_isVideoObject != value)
                {
                    _isVideoObject = value;
                    OnPropertyChanged("IsVideoObject");
                }
            }
        }

        /// <summary>
        /// Assigning a new collection raises "LibraryChapters", but the CollectionChanged handler
        /// stays attached only to the collection created in the constructor.
        /// </summary>
        public ObservableCollection<LibraryChapter> LibraryChapters
        {
            get { return _libraryChapters; }
            set
            {
                if (_libraryChapters != value)
                {
                    _libraryChapters = value;
                    OnPropertyChanged("LibraryChapters");
                }
            }
        }

        /// <summary>
        /// The chapter list is created here so it is never null after construction.
        /// </summary>
        public LibraryVideo()
        {
            _libraryChapters = new ObservableCollection<LibraryChapter>();
            _libraryChapters.CollectionChanged += LibraryChapters_CollectionChanged;
        }

        public long GetRemovedDataSize()
        {
            long dataSize = 0;

            return dataSize;
        }

        private void LibraryChapters_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {

            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    break;
                case NotifyCollectionChangedAction.Remove:

                    break;
                case NotifyCollectionChangedAction.Replace:
                    break;
                case NotifyCollectionChangedAction.Move:
                    break;
                case NotifyCollectionChangedAction.Reset:
                    break;
            }
        }
    }
}
