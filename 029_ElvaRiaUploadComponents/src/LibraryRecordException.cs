/*
 * Defines a serializable exception for failures tied to a library record, carrying the record's
 * type and id alongside the standard Exception constructors.
 */
using System;

namespace ElvaRia.Upload.Components
{
    [Serializable]
    public class LibraryRecordException : Exception
    {
        /// <summary>
        /// No constructor sets RecordType or RecordId, so callers assign them after construction,
        /// for example with an object initializer.
        /// </summary>
        public RecordTypes RecordType { get; set;}
        public int RecordId { get; set;}

        public LibraryRecordException()
        {
        }

        public LibraryRecordException( string message ) : base( message )
        {
        }

        public LibraryRecordException( string message, Exception inner ) : base( message, inner )
        {
        }

        protected LibraryRecordException( System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context ) : base( info, context )
        {
        }
    }
}
