using System;

namespace CaptureAndConvert
{
    /// <summary>A capture or conversion graph failed; HResult carries the failing call's code.</summary>
    public class RecorderException : Exception
    {
        public RecorderException(string message) : base(message) { }

        public RecorderException(string message, int hresult) : base(message) { HResult = hresult; }

        public RecorderException(string message, string missingComponent) : base(message) { MissingComponent = missingComponent; }

        public RecorderException(string message, Exception inner) : base(message, inner) { }

        /// <summary>The filter or codec that could not be found, if that was the cause.</summary>
        public string MissingComponent { get; set; }

        public new int HResult
        {
            get { return base.HResult; }
            set { base.HResult = value; }
        }
    }
}
