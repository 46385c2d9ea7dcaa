using System;
using System.Diagnostics;

namespace ElvaRia.Upload.Components.Conversion
{
    /// <summary>
    /// A conversion progress or error message that the conversion helper program sends over the named pipe
    /// (BinaryFormatter). Tag holds an Exception (or CvDvrError) when the conversion failed.
    /// </summary>
    [Serializable]
    public class CvConversionMessage
    {
        public CvConversionMessage()
        {
            // The receiver matches the id against the process it started.
            using (var current = Process.GetCurrentProcess())
            {
                ProcessID = current.Id;
            }
        }

        public int ProcessID { get; set; }

        public string LogFilePath { get; set; }

        public object Tag { get; set; }

        public double Progress { get; set; }

        public ConversionStaus Status { get; set; }
    }
}
