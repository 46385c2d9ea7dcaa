using System;
using System.Runtime.Serialization;

namespace ElvaRia.Upload.Components.Conversion
{
    /// <summary>
    /// <c>CvDvrError</c> defines an standard error or exception specific to Error Codes of CvDvr.
    /// </summary>
    [Serializable()]
    public class CvDvrError : Exception
    {
        /// <summary>
        /// Default class constructor.
        /// </summary>
        public CvDvrError() { }
        /// <summary>
        /// Constructor using an exception message.
        /// </summary>
        /// <param name="message">Specified the exception message.</param>
        public CvDvrError(string message) : base(message) { }
        /// <summary>
        /// Constructor using an exception message and inner exception.
        /// </summary>
        /// <param name="message">Specified the exception message.</param>
        /// <param name="innerException">The inner exception message.</param>
        public CvDvrError(string message, Exception innerException) : base(message, innerException) { }
        /// <summary>
        /// Constructor using an exception message, object, and context.
        /// </summary>
        /// <param name="info">The serialized object data about the exception being thrown.</param>
        /// <param name="context">The contextual information about the source or destination.</param>
        public CvDvrError(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }
}
