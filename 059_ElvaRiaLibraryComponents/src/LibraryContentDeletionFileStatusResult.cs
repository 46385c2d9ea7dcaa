/*
 * Data contract for the outcome of one expected file status on a chapter during a content-deletion
 * run. The expected status lives as an enum and as text kept in step by their setters; only the
 * text is a data member, so serialization writes and reads the name form. Modification time is
 * kept as ticks with a derived display string.
 */
using System;
using System.Runtime.Serialization;

namespace ElvaRia.Library.Components
{
    [DataContract(Name = "fileStatus")]
    public class LibraryContentDeletionFileStatusResult
    {
        private string displayedExpectingFileStatus;
        private LibraryFileStatus expectingFileStatus;
        private ProcessStatus status;
        private string displayedLastModificationTime;
        private long lastModificationTimeStamp;

        [DataMember(Name = "chapterId")]
        public int ChapterId { get; set; }

        [DataMember(Name = "expectingStatus")]
        public string DisplayedExpectingFileStatus
        {
            get
            {
                return displayedExpectingFileStatus;
            }
            set
            {
                if (displayedExpectingFileStatus != value)
                {
                    displayedExpectingFileStatus = value;
                    var libFileStatus = LibraryFileStatus.Unknown;
                    // Accepts comma-joined flag names or a numeric string, case-sensitive; on
                    // failure the text is kept and ExpectingFileStatus is unchanged, so the two
                    // can disagree.
                    if (Enum.TryParse<LibraryFileStatus>(value, out libFileStatus))
                    {
                        expectingFileStatus = libFileStatus;
                    }
                }
            }
        }

        public LibraryFileStatus ExpectingFileStatus
        {
            get
            {
                return expectingFileStatus;
            }
            set
            {
                if (expectingFileStatus != value)
                {
                    expectingFileStatus = value;
                    // ToString joins the names of set flags with commas, which the string setter
                    // parses back to the same value; for values that have alias names, which name
                    // appears is not fixed.
                    displayedExpectingFileStatus = value.ToString();
                }
            }
        }

        [DataMember(Name = "message")]
        public string Message { get; set; }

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

        [DataMember(Name = "lastModificationTime")]
        public string DisplayedLastModificationTime
        {
            get
            {
                return displayedLastModificationTime;
            }
            // Text from the wire is discarded; the LastModificationTimeStamp setter is the only
            // writer of this string.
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
                // Unchanged values skip the rebuild, so a timestamp of 0 never produces display
                // text.
                if (lastModificationTimeStamp != value)
                {
                    lastModificationTimeStamp = value;

                    var lastModificationTime = new DateTime(value);
                    displayedLastModificationTime = string.Format("{0}, {1}", 
                        lastModificationTime.ToLongDateString(), 
                        lastModificationTime.ToLongTimeString());

                }
            }
        }
    }
}
