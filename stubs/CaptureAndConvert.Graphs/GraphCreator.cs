// Stand-in for CaptureAndConvert.GraphCreator: hands out the ffmpeg-backed conversion graphs and
// the capture stand-in in place of DirectShow graphs.
using System;
using System.IO;
using CaptureAndConvert.Graphs;
using CaptureAndConvert.ManagedDirectShowLight;

namespace CaptureAndConvert
{
    public static class GraphCreator
    {
        /// <summary>
        /// The graph that converts source into target: a TSIndexer for MPTS, the dvr-ms graph for
        /// dvr-ms sources, the light Windows Media graphs for AVI/MPEG/WMV sources to WMV, otherwise
        /// a plain ConvertGraph.
        /// </summary>
        public static ConvertGraph CreateConvertGraph(ApplicationSource application, VideoContainerType target, long[] splitPoints, bool useFrame, bool[] enabledSegments, string source, string targetDirectory)
        {
            string ext = Path.GetExtension(source ?? String.Empty).ToLowerInvariant();
            if (target == VideoContainerType.MPTS)
                return new TSIndexer(application, source, targetDirectory);
            if (ext == Constants.FILE_EXTENSION_DVRMS)
                return new DVRMS2AVIConvertGraph(application, target, splitPoints, useFrame, enabledSegments, source, targetDirectory);
            if (target == VideoContainerType.WMV)
            {
                switch (ext)
                {
                    case ".avi": return new AVI2WMVConvertGraph(application, splitPoints, useFrame, enabledSegments, source, targetDirectory);
                    case ".mpg":
                    case ".mpeg": return new MPEG2WMVConvertGraph(application, splitPoints, useFrame, enabledSegments, source, targetDirectory);
                    case ".wmv":
                    case ".asf": return new WMV2WMVConvertGraph(application, splitPoints, useFrame, enabledSegments, source, targetDirectory);
                }
            }
            return new ConvertGraph(application, target, splitPoints, useFrame, enabledSegments, source, targetDirectory);
        }

        /// <summary>The graph that joins the sources, in order, into one file of the target container.</summary>
        public static ConvertGraph CreateConcatenateGraph(ApplicationSource application, VideoContainerType target, long[] splitPoints, bool useFrame, bool[] enabledSegments, string[] sources, string targetDirectory)
        {
            return new ConcatenateGraph(application, target, sources, targetDirectory);
        }

        /// <summary>The time-shift (stream buffer) preview of a tuner, drawn into window.</summary>
        public static CaptureGraph CreateSBESourceGraph(ApplicationSource application, IntPtr window, int tunerId, TunerInput input)
        {
            return new CaptureGraph(application, window, tunerId, input);
        }
    }
}
