/*
 * Data contract for one record in a content-deletion result, with its chapters, a message, a
 * process status, and a modification time held as ticks plus a display string derived from them.
 */
using System;
using System.Runtime.Serialization;

namespace ElvaRia.Library.Components
{
    [DataContract(Name = "record")]
    public class LibraryContentDeletionRecordResult
    {
        private string displayedLastModificationTime;
        private long lastModificationTimeStamp;
        private ProcessStatus status;
        
        [DataMember(Name = "id")]
        public int Id { get; set; }

        [DataMember(Name = "title")]
        public string Title { get; set; }

        [DataMember(Name = "message")]
        public string Message { get; set; }

        [DataMember(Name = "chapters")]
        public LibraryContentDeletionChapterResult[] Chapters { get; set; }

        [DataMember(Name = "lastModificationTime")]
        public string DisplayedLastModificationTime
        {
            get
            {
                return displayedLastModificationTime;
            }
            // Ignores incoming text; the string is rebuilt only when LastModificationTimeStamp
            // changes, using the current culture's long date and long time formats.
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
                    lastModificationTimeStamp = value;

                    // The value is read as ticks; outside DateTime's range this throws after the
                    // field has already been updated.
                    var lastModificationTime = new DateTime(value);
                    displayedLastModificationTime = string.Format("{0}, {1}",
                        lastModificationTime.ToLongDateString(),
                        lastModificationTime.ToLongTimeString());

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

        /// <summary>
        /// Sets Unstarted, which equals the enum default 0. DataContractSerializer does not run
        /// constructors when reading, so a deserialized record's Status comes only from its status
        /// member.
        /// </summary>
        public LibraryContentDeletionRecordResult()
        {
            this.status = ProcessStatus.Unstarted;
        }
    }
}
