/*
 * Data contract for one chapter in a content-deletion result, carrying a message, a process status
 * and per-status outcomes. File status is held both as the enum and as text, and each setter keeps
 * the other in step; only the text form is a data member, so it is what gets serialized and what
 * sets FileStatus when read back. The modification time is likewise held as ticks with a derived
 * display string.
 */
using System;
using System.Runtime.Serialization;

namespace ElvaRia.Library.Components
{
    [DataContract(Name = "chapter")]
    public class LibraryContentDeletionChapterResult
    {
        private string displayedFileStatus;
        private ProcessStatus status;
        private string displayedLastModificationTime;
        private long lastModificationTimeStamp;
        private LibraryFileStatus fileStatus;

        [DataMember(Name = "id")]
        public int Id { get; set; }

        [DataMember(Name = "title")]
        public string Title { get; set; }

        [DataMember(Name = "message")]
        public string Message { get; set; }

        [DataMember(Name = "fileStatus")]
        public string DisplayedFileStatus
        {
            get
            {
                return displayedFileStatus;
            }
            set
            {
                if (displayedFileStatus != value)
                {
                    displayedFileStatus = value;

                    var tmpFileStatus = LibraryFileStatus.Unknown;
                    // Enum.TryParse accepts one name, comma-separated flag names or a number,
                    // matching case; text that fails to parse is still kept for display while
                    // FileStatus keeps its previous value.
                    if (Enum.TryParse<LibraryFileStatus>(value, out tmpFileStatus))
                    {
                        fileStatus = tmpFileStatus;
                    }
                }
            }
        }

        [DataMember(Name = "status")]
        public ProcessStatus Status
        {
            get
            {
                return status;
            }
            set
            {
                if (status != value)
                {
                    status = value;
                }
            }
        }

        [DataMember(Name = "fileStatusResults")]
        public LibraryContentDeletionFileStatusResult[] FileStatusResults { get; set; }

        [DataMember(Name = "lastModificationTime")]
        public string DisplayedLastModificationTime
        {
            get
            {
                return displayedLastModificationTime;
            }
            // Incoming text is ignored; only the LastModificationTimeStamp setter fills this
            // string.
            set { }

        }

        [DataMember(Name = "lastModificationTimeStamp")]
        public long LastModificationTimeStamp
        {
            get
            {
                return lastModificationTimeStamp;
            }
            set
            {
                if (lastModificationTimeStamp != value)
                {
                    // The field is stored before the conversion, so a tick count that makes new
                    // DateTime throw still leaves the new timestamp paired with the old display
                    // text.
                    lastModificationTimeStamp = value;

                    var lastModificationTime = new DateTime(value);
                    displayedLastModificationTime = string.Format("{0}, {1}",
                        lastModificationTime.ToLongDateString(),
                        lastModificationTime.ToLongTimeString());

                }
            }
        }

        public LibraryFileStatus FileStatus
        {
            get
            {
                return fileStatus;
            }
            set
            {
                // Because of this guard, setting Unknown on a new object leaves
                // DisplayedFileStatus null rather than a name.
                if (fileStatus != value)
                {
                    fileStatus = value;
                    displayedFileStatus = value.ToString();
                }
            }
        }
    }
}
