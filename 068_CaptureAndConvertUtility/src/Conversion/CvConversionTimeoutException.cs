using System;
using System.Runtime.Serialization;
using ElvaRia.Upload.Components.Conversion;

namespace CaptureAndConvertUtility.Conversion
{
    /// <summary>
    /// Sent to the parent when a conversion reports no progress within ConversionTimeout. It is a
    /// CvDvrError, so the parent treats it as a failed conversion.
    /// </summary>
    [Serializable]
    public class CvConversionTimeoutException : CvDvrError
    {
        public CvConversionTimeoutException()
            : base("Conversion timed out: no progress was reported within the time allowed.") { }

        protected CvConversionTimeoutException(SerializationInfo info, StreamingContext context)
            : base(info, context) { }
    }
}
