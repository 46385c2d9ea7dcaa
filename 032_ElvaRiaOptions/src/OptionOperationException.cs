/*
 * Defines an exception for option operations, with the usual constructor set.
 */
using System;
using System.Runtime.Serialization;

namespace ElvaRia.Options
{
    [Serializable]
    public class OptionOperationException : Exception
    {
        public OptionOperationException() : base() { }
        public OptionOperationException(String message) : base(message) { }
        public OptionOperationException(String message, Exception inner) : base(message, inner) { }
        /// <summary>
        /// Needed so the Serializable type can be rebuilt from serialized data.
        /// </summary>
        protected OptionOperationException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }
}
