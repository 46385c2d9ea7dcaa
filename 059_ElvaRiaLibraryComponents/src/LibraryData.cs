namespace ElvaRia.Library.Components
{
    /// <summary>
    /// Shared fields of category, record and chapter models; the converters copy these plus subtype
    /// scalars other than ApproximateSize, while nested arrays stay null.
    /// </summary>
    public class LibraryData
    {
        public int ParentId { get; set; }

        public int Id { get; set; }

        public string Title { get; set; }
    }

    

    /// <summary>
    /// Represents a record
    /// </summary>
    public class LibraryRecordData : LibraryData
    {
        /// <summary>
        /// Get the object type
        /// </summary>
        public int ObjectType { get; set; }

        /// <summary>
        /// Represents a TrackingCode
        /// </summary>
        public string TrackingCode { get; set; }

        /// <summary>
        /// Get chapters in the record
        /// </summary>
        public LibraryChapterData[] Chapters { get; set; }
        
    }

    /// <summary>
    /// Represents a chapter
    /// </summary>
    public class LibraryChapterData : LibraryData
    {
        /// <summary>
        /// Get file extension
        /// </summary>
        public string FileExtension { get; set; }
        
        /// <summary>
        /// Get Checksum
        /// </summary>
        public string Checksum { get; set; }

        /// <summary>
        /// Get or set the local file status
        /// </summary>
        public LibraryFileStatus FileStatus { get; set; }

        /// <summary>
        /// Approximated size in bytes
        /// </summary>
        public long ApproximateSize { get; set; }

    }


    /// <summary>
    /// Represents a category
    /// </summary>
    public class LibraryCategoryData : LibraryData
    {
        /// <summary>
        /// Get children
        /// </summary>
        public LibraryCategoryData[] Children { get; set; }

        /// <summary>
        /// Get records in the category
        /// </summary>
        public LibraryRecordData[] Records { get; set; }
    }
}
