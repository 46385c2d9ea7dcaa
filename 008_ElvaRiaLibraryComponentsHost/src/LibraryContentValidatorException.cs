/*
 * Exception type for library content validation failures, with the usual set of exception
 * constructors.
 */
using System;

namespace ElvaRia.Library.Components.Host
{
    public class LibraryContentValidatorException : Exception
    {
        #region Constructors

        public LibraryContentValidatorException()
        {
        }

        public LibraryContentValidatorException(string message)
            : base(message)
        {
        }

        public LibraryContentValidatorException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        /// <summary>
        /// Used by serialization to rebuild the exception from SerializationInfo and the streaming
        /// context.
        /// </summary>
        public LibraryContentValidatorException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
            : base(info, context)
        {
        }

        #endregion Constructors

    }
}
