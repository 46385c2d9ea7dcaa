/*
 * Models one library record and derives its summary flags from its chapters. Each chapter added to
 * LibraryChapterModels is checked once on arrival, which can clear AutoRemoval and Removed or set
 * RemovalFailed. Each added chapter also gets a PropertyChanged handler, so later changes to its
 * RemovalFailed or LibraryFileStatus update the record. SyncOnline follows TrackingCode, and
 * clearing RemovalFailed cascades down to every chapter. GetRemovedDataSize sums the sizes of
 * chapters whose files were deleted.
 */
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Collections;

using ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    internal class LibraryRecordModel : LibraryDataModel
    {
        public LibraryRecordModel()
        {
            // Both flags start true and are only cleared as chapters arrive, so a record with no
            // chapters reads as removed and auto-removable.
            this.autoRemoval = true;
            this.removed = true;
            this.libraryChapterModels = new ObservableCollection<LibraryChapterModel>();
            // Attaching here means every chapter added after construction reaches
            // UpdateModelAfterChaptersAdded.
            this.libraryChapterModels.CollectionChanged += this.libraryChapterModels_CollectionChanged;
        }

        public bool SyncOnline
        {
            get
            {
                return this.syncOnline;
            }
            // Private, because the value is only set from TrackingCode.
            private set
            {
                if (this.syncOnline != value)
                {
                    this.syncOnline = value;
                    this.OnPropertyChanged("SyncOnline");
                }
            }
        }

        public bool Removed
        {
            get
            {
                return this.removed;
            }
            set
            {
                if (this.removed != value)
                {
                    this.removed = value;
                    this.OnPropertyChanged("Removed");
                }
            }
        }

        public bool BeingRemoved
        {
            get
            {
                return this.beingRemoved;
            }
            set
            {
                if (this.beingRemoved != value)
                {
                    this.beingRemoved = value;
                    this.OnPropertyChanged("BeingRemoved");
                }
            }
        }

        public bool AutoRemoval
        {
            get
            {
                return this.autoRemoval;
            }
            // Private and only ever set to false, when an added chapter lacks the NotPresent flag,
            // so once cleared it stays false.
            private set
            {
                if (this.autoRemoval != value)
                {
                    this.autoRemoval = value;
                    this.OnPropertyChanged("AutoRemoval");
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
                if (this.removalFailed != value)
                {
                    this.removalFailed = value;
                    this.OnPropertyChanged("RemovalFailed");

                    // The field is assigned before this loop runs. When clearing a chapter's
                    // RemovalFailed raises its event, UpdateAfterLibraryChapterModelRemovalFailed
                    // sees the record already cleared and does nothing. The cascade only runs
                    // downward on clearing; setting true changes no chapter.
                    if (!this.removalFailed)
                    {
                        foreach (LibraryChapterModel libraryChapterModel in this.libraryChapterModels)
                        {
                            libraryChapterModel.RemovalFailed = false;
                            libraryChapterModel.RemovalError = string.Empty;
                        }

                        this.RemovalFailedMessage = string.Empty;
                    }
                }
            }
        }

        public string RemovalFailedMessage
        {
            get
            {
                return this.removalFailedMessage;
            }
            set
            {
                if (this.removalFailedMessage != value)
                {
                    this.removalFailedMessage = value;
                    this.OnPropertyChanged("RemovalFailedMessage");
                }
            }
        }

        public string TrackingCode
        {
            get
            {
                return this.trackingCode;
            }
            set
            {
                if (this.trackingCode != value)
                {
                    this.trackingCode = value;
                    this.OnPropertyChanged("TrackingCode");

                    // Example: "" or null gives SyncOnline false, and "X1" gives true. Assigning
                    // the same code again skips this step.
                    if (string.IsNullOrEmpty(this.trackingCode))
                    {
                        this.SyncOnline = false;
                    }
                    else
                    {
                        this.SyncOnline = true;
                    }
                }
            }
        }

        public bool? Selected
        {
            get
            {
                return this.selected;
            }
            set
            {
                if (this.selected != value)
                {
                    this.selected = value;
                    this.OnPropertyChanged("Selected");
                }
            }
        }

        public ObservableCollection<LibraryChapterModel> LibraryChapterModels
        {
            get
            {
                return this.libraryChapterModels;
            }
            set
            {
                if (this.libraryChapterModels != value)
                {
                    this.libraryChapterModels = value;
                    this.OnPropertyChanged("LibraryChapterModels");
                }
            }
        }

        public long GetRemovedDataSize()
        {
            long removedDataSize = 0;

            foreach (LibraryChapterModel libraryChapterModel in this.LibraryChapterModels)
            {
                // A chapter counts only if FilesDeleted is set and NotPresent is clear. Example:
                // sizes 100 with FilesDeleted, 50 with FilesDeleted and NotPresent, and 30 with
                // neither give 100.
                if ((libraryChapterModel.LibraryFileStatus & LibraryFileStatus.NotPresent) != LibraryFileStatus.NotPresent && (libraryChapterModel.LibraryFileStatus & LibraryFileStatus.FilesDeleted) == LibraryFileStatus.FilesDeleted)
                {
                    removedDataSize += libraryChapterModel.Size;
                }
            }

            return removedDataSize;
        }

        private void UpdateModelAfterChaptersAdded(IList items)
        {
            // Cast turns the untyped NewItems into chapters; an item of any other type throws
            // InvalidCastException.
            foreach (LibraryChapterModel libraryChapterModel in items.Cast<LibraryChapterModel>().ToList())
            {
                // On this path each flag only moves one way. One chapter without NotPresent clears
                // AutoRemoval, one failed chapter sets RemovalFailed, and one chapter without
                // FilesDeleted clears Removed.
                if (this.autoRemoval && (libraryChapterModel.LibraryFileStatus & LibraryFileStatus.NotPresent) != LibraryFileStatus.NotPresent)
                {
                    this.AutoRemoval = false;
                }

                if (!this.removalFailed && libraryChapterModel.RemovalFailed)
                {
                    this.RemovalFailed = true;
                }

                if (this.removed && (libraryChapterModel.LibraryFileStatus & LibraryFileStatus.FilesDeleted) != LibraryFileStatus.FilesDeleted)
                {
                    this.Removed = false;
                }

                // From here on, this chapter's RemovalFailed and LibraryFileStatus changes reach
                // libraryChapterModel_PropertyChanged.
                libraryChapterModel.PropertyChanged += this.libraryChapterModel_PropertyChanged;
            }
        }

        private void UpdateAfterLibraryChapterModelRemovalFailed(LibraryChapterModel libraryChapterModel)
        {
            // A chapter that failed makes the record fail at once.
            if (libraryChapterModel.RemovalFailed)
            {
                this.RemovalFailed = true;
            }
            else
            {
                if (this.removalFailed)
                {
                    // The record is cleared only when no chapter still has RemovalFailed set.
                    // Example: chapters A and B both failed and A is cleared; B is still failed,
                    // so the record stays failed until B clears too.
                    bool flags = true;

                    foreach (LibraryChapterModel cModel in this.LibraryChapterModels)
                    {
                        if (cModel.RemovalFailed)
                        {
                            flags = false;

                            break;
                        }
                    }

                    if (flags)
                    {
                        this.RemovalFailed = false;
                    }
                }
            }
        }

        private void UpdateAfterLibraryChapterModelLibraryFileStatus(LibraryChapterModel libraryChapterModel)
        {
            // Unlike the add path, this recomputes from all chapters, so Removed can turn back to
            // true. Example: two chapters, one with FilesDeleted; when the other gains
            // FilesDeleted, Removed becomes true. An empty collection also gives true.
            bool flags = true;

            foreach (LibraryChapterModel cModel in this.LibraryChapterModels)
            {
                if ((cModel.LibraryFileStatus & LibraryFileStatus.FilesDeleted) != LibraryFileStatus.FilesDeleted)
                {
                    flags = false;

                    break;
                }
            }

            this.Removed = flags;
        }

        private void libraryChapterModels_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                // Only additions update the flags and attach handlers. Moves, removals,
                // replacements and resets leave the record's flags and existing handlers
                // unchanged.
                case NotifyCollectionChangedAction.Add:
                    this.UpdateModelAfterChaptersAdded(e.NewItems);

                    break;
                case NotifyCollectionChangedAction.Move:

                    break;
                case NotifyCollectionChangedAction.Remove:

                    break;
                case NotifyCollectionChangedAction.Replace:

                    break;
                case NotifyCollectionChangedAction.Reset:

                    break;
            }
        }

        private void libraryChapterModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            LibraryChapterModel libraryChapterModel = (LibraryChapterModel) sender;

            // These names must match the strings LibraryChapterModel passes to OnPropertyChanged;
            // changes to any other chapter property are ignored.
            switch (e.PropertyName)
            {
                case "RemovalFailed":
                    this.UpdateAfterLibraryChapterModelRemovalFailed(libraryChapterModel);

                    break;
                case "LibraryFileStatus":
                    this.UpdateAfterLibraryChapterModelLibraryFileStatus(libraryChapterModel);

                    break;
            }
        }

        private bool syncOnline;
        private bool removed;
        private bool beingRemoved;
        private bool autoRemoval;
        private bool removalFailed;
        private string removalFailedMessage;
        private string trackingCode;
        private bool? selected;
        private ObservableCollection<LibraryChapterModel> libraryChapterModels;
    }
}
