/*
 * Holds one chapter's file data and removal outcome, plus a collection of per-status models, on
 * top of the Id, ParentId and Title from LibraryDataModel. Each setter raises PropertyChanged only
 * when the value actually changes. LibraryRecordModel relies on this: it listens for RemovalFailed
 * and LibraryFileStatus on every chapter added to its collection and recomputes its own flags.
 */
using System.Collections.ObjectModel;

using ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    internal class LibraryChapterModel : LibraryDataModel
    {
        public LibraryChapterModel()
        {
            // The collection exists from construction, so callers can add status models without a
            // null check.
            this.libraryChapterFileStatusModels = new ObservableCollection<LibraryChapterFileStatusModel>();
        }

        public long Size
        {
            get
            {
                return this.size;
            }
            set
            {
                if (this.size != value)
                {
                    this.size = value;
                    this.OnPropertyChanged("Size");
                }
            }
        }

        public long ApproximateSize
        {
            get
            {
                return this.approximateSize;
            }
            set
            {
                if (this.approximateSize != value)
                {
                    this.approximateSize = value;
                    this.OnPropertyChanged("ApproximateSize");
                }
            }
        }

        public string Extension
        {
            get
            {
                return this.extension;
            }
            set
            {
                if (this.extension != value)
                {
                    this.extension = value;
                    this.OnPropertyChanged("Extension");
                }
            }
        }

        public LibraryFileStatus LibraryFileStatus
        {
            get
            {
                return this.libraryFileStatus;
            }
            set
            {
                // Elsewhere the status is tested as bit flags: LibraryRecordModel checks it with &
                // against FilesDeleted and NotPresent. A change here makes the owning record
                // recompute whether all its chapters are removed.
                if (this.libraryFileStatus != value)
                {
                    this.libraryFileStatus = value;
                    this.OnPropertyChanged("LibraryFileStatus");
                }
            }
        }

        public bool RemovalFailed
        {
            get
            {
                return this.removalFailed;
            }
            set
            {
                // A change to true makes the owning record fail as well. A change to false clears
                // the record's flag only when no other chapter still has it set.
                if (this.removalFailed != value)
                {
                    this.removalFailed = value;
                    this.OnPropertyChanged("RemovalFailed");
                }
            }
        }

        public string RemovalError
        {
            get
            {
                return this.removalError;
            }
            set
            {
                // String != compares text, so assigning an equal string raises no event.
                if (this.removalError != value)
                {
                    this.removalError = value;
                    this.OnPropertyChanged("RemovalError");
                }
            }
        }

        public ObservableCollection<LibraryChapterFileStatusModel> LibraryChapterFileStatusModels
        {
            get
            {
                return this.libraryChapterFileStatusModels;
            }
            set
            {
                // This compares references. Assigning a different collection raises the event even
                // if it holds the same items, and the old collection is simply replaced.
                if (this.libraryChapterFileStatusModels != value)
                {
                    this.libraryChapterFileStatusModels = value;
                    this.OnPropertyChanged("LibraryChapterFileStatusModels");
                }
            }
        }

        private long size;
        private long approximateSize;
        private string extension;
        private LibraryFileStatus libraryFileStatus;
        private bool removalFailed;
        private string removalError;
        private ObservableCollection<LibraryChapterFileStatusModel> libraryChapterFileStatusModels;
    }
}
