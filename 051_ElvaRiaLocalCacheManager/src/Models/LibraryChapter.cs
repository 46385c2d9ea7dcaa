/*
 * Models one chapter of a video with its size, approximate size, file extension and checksum, on
 * top of the shared Id, ParentId and Title.
 */
namespace ElvaRia.LocalCache.Manager.Models
{
    public class LibraryChapter : LibraryBaseData
    {
        private long _size;
        private long _approximateSize;
        private string _extension;
        private string _chapterChecksum;

        /// <summary>
        /// Size is not set by LibraryChapterController, so it stays 0 until assigned elsewhere.
        /// </summary>
        public long Size
        {
            get
            {
                return _size;
            }
            
            set
            {
                if (_size != value)
                {
                    _size = value;
                    OnPropertyChanged("Size");
                }
            }
        }

        /// <summary>
        /// ApproximateSize is filled from the controller parameter at creation and is kept apart
        /// from Size.
        /// </summary>
        public long ApproximateSize
        {
            get { return _approximateSize; }
            set
            {
                if (_approximateSize != value)
                {
                    _approximateSize = value;
                    OnPropertyChanged("ApproximateSize");
                }
            }
        }

        public string Extension
        {
            get
            {
                return _extension;
            }

            set
            {
                if (_extension != value)
                {
                    _extension = value;
                    OnPropertyChanged("Extension");
                }
            }
        }

        /// <summary>
        /// Unlike the other setters, this one stores a changed checksum without raising
        /// PropertyChanged, so listeners are not told of checksum changes.
        /// </summary>
        public string ChapterChecksum
        {
            get { return _chapterChecksum; }
            set
            {
                if (_chapterChecksum != value)
                {
                    _chapterChecksum = value;                    
                }                
            }
        }
    }
}
