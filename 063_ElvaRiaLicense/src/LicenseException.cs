/*
 * Exception type for licence failures, thrown by ActivateData on a checksum mismatch and by
 * CustomKeyIdConverter for an invalid key, with the standard set of constructors.
 */
using System;
using System.Runtime.Serialization;

namespace ElvaRia.License
{
    public class LicenseException : Exception
    {
        public LicenseException()
        {
        }

        public LicenseException(string message)
            : base(message)
        {
        }

        /// <summary>
        /// Rebuilds the exception from serialized data when it crosses a serialization boundary.
        /// </summary>
        protected LicenseException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        public LicenseException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

    }
}
