// Stand-ins for CaptureAndConvert.ManagedDirectShowLight, the light DirectShow graphs that recompress
// AVI, MPEG and WMV sources to Windows Media; ffmpeg does the work.
using System;
using CaptureAndConvert.Graphs;

namespace CaptureAndConvert.ManagedDirectShowLight
{
    /// <summary>A filter, codec or program the graph needs is not installed.</summary>
    public class MissingComponentException : RecorderException
    {
        public MissingComponentException(string message, string missingComponent)
            : base(message, missingComponent)
        {
            HResult = unchecked((int)0x80040154); // REGDB_E_CLASSNOTREG
        }
    }

    /// <summary>The source file cannot be read by the graph.</summary>
    public class UnsupportedSourceException : RecorderException
    {
        public UnsupportedSourceException(string message)
            : base(message)
        {
            HResult = unchecked((int)0x80040265); // VFW_E_UNSUPPORTED_STREAM
        }
    }

    public class AVI2WMVConvertGraph : ConvertGraph
    {
        public AVI2WMVConvertGraph(ApplicationSource application, long[] splitPoints, bool useFrame, bool[] enabledSegments, string sourceFilename, string targetDirectory)
            : base(application, VideoContainerType.WMV, splitPoints, useFrame, enabledSegments, sourceFilename, targetDirectory) { }
    }

    public class MPEG2WMVConvertGraph : ConvertGraph
    {
        public MPEG2WMVConvertGraph(ApplicationSource application, long[] splitPoints, bool useFrame, bool[] enabledSegments, string sourceFilename, string targetDirectory)
            : base(application, VideoContainerType.WMV, splitPoints, useFrame, enabledSegments, sourceFilename, targetDirectory) { }
    }

    public class WMV2WMVConvertGraph : ConvertGraph
    {
        public WMV2WMVConvertGraph(ApplicationSource application, long[] splitPoints, bool useFrame, bool[] enabledSegments, string sourceFilename, string targetDirectory)
            : base(application, VideoContainerType.WMV, splitPoints, useFrame, enabledSegments, sourceFilename, targetDirectory) { }
    }
}
