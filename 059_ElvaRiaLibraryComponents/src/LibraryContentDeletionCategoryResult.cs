/*
 * Data contract for one category in a content-deletion result tree, holding its nested categories
 * and records. The modification time travels twice: as raw ticks and as a readable string derived
 * from them.
 */
using System;
using System.Runtime.Serialization;

namespace ElvaRia.Library.Components
{
    [DataContract(Name = "category")]
    public class LibraryContentDeletionCategoryResult
    {
        private string displayedLastModificationTime;
        private long lastModificationTimeStamp;

        [DataMember(Name = "id")]
        public int Id { get; set; }

        [DataMember(Name = "title")]
        public string Title { get; set; }

        [DataMember(Name = "lastModificationTime")]
        public string DisplayedLastModificationTime
        {
            get
            {
                return displayedLastModificationTime;
            }
            // Incoming text is discarded; the string is only rebuilt by the
            // LastModificationTimeStamp setter.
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
                // Only a changed value rebuilds the text, so assigning 0 to a fresh object leaves
                // DisplayedLastModificationTime null. The value is read as ticks; a negative or
                // over-range value makes new DateTime throw ArgumentOutOfRangeException.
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

        [DataMember(Name = "categories")]
        public LibraryContentDeletionCategoryResult[] Categories { get; set; }

        [DataMember(Name = "records")]
        public LibraryContentDeletionRecordResult[] Records { get; set; }
    }
}
