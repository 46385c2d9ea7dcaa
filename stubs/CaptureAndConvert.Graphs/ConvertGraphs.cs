// Stand-ins for CaptureAndConvert's special DirectShow graphs (transport stream indexer, dvr-ms
// splitter, Windows Media recompressor, concatenation); the media work is done by ffmpeg/ffprobe.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using CaptureAndConvert.Utilities;

namespace CaptureAndConvert.Graphs
{
    /// <summary>
    /// Builds the seek index (&lt;file name&gt;&lt;TargetFileExtension&gt;, ".inx") of an MPEG
    /// transport stream in IndexPath: one line per key frame, "time in seconds TAB byte offset".
    /// Progress runs from 0 to 100; IsIndexDone turns true when it ends, also after a failure.
    /// </summary>
    public class TSIndexer : ConvertGraph
    {
        private volatile bool _isIndexDone;
        private Process _probe;

        public TSIndexer(ApplicationSource application, string sourceFilename, string indexPath)
            : base(application, VideoContainerType.MPTS, null, false, null, sourceFilename, indexPath)
        {
            IndexPath = indexPath;
            TargetFileExtension = ".inx";
        }

        /// <summary>Folder of the index; the source's folder when empty.</summary>
        public string IndexPath
        {
            get { return TargetDirectory; }
            set { TargetDirectory = value; }
        }

        public bool IsIndexDone
        {
            get { return _isIndexDone; }
        }

        protected override void CheckEncoders() { }

        protected override double FullProgress
        {
            get { return 100; }
        }

        protected override List<Segment> CreateSegments()
        {
            string dir = String.IsNullOrEmpty(IndexPath) ? Path.GetDirectoryName(FFmpeg.LocalPath(SourceFilename)) : FFmpeg.LocalPath(IndexPath);
            return new List<Segment> { new Segment { Start = 0, End = -1, OutputFile = Path.Combine(dir, Path.GetFileName(FFmpeg.LocalPath(SourceFilename)) + TargetFileExtension) } };
        }

        public override void Start()
        {
            _isIndexDone = false;
            try
            {
                base.Start();
            }
            catch
            {
                _isIndexDone = true;
                throw;
            }
        }

        public override void Stop()
        {
            Process probe = _probe;
            try { if (probe != null && !probe.HasExited) probe.Kill(); } catch (Exception) { }
            base.Stop();
        }

        protected override void Dispose(bool disposing)
        {
            Process probe = _probe;
            try { if (probe != null && !probe.HasExited) probe.Kill(); } catch (Exception) { }
            base.Dispose(disposing);
        }

        protected override void Convert()
        {
            try
            {
                string source = FFmpeg.LocalPath(SourceFilename);
                long length = new FileInfo(source).Length;
                string stream = SrcVideoProperty.HasVideo ? "v:0" : "a:0";
                string indexFile = Segments[0].OutputFile;
                using (StreamWriter writer = new StreamWriter(indexFile, false))
                using (Process probe = new Process())
                {
                    probe.StartInfo.FileName = FFmpeg.FFPROBE_EXE_NAME;
                    probe.StartInfo.Arguments = String.Format("-v error -select_streams {0} -show_entries packet=pts_time,pos,flags -of csv=p=0 {1}", stream, FFmpeg.Quote(source));
                    probe.StartInfo.UseShellExecute = false;
                    probe.StartInfo.CreateNoWindow = true;
                    probe.StartInfo.RedirectStandardOutput = true;
                    probe.StartInfo.RedirectStandardError = true;
                    probe.Start();
                    _probe = probe;
                    probe.ErrorDataReceived += delegate { };
                    probe.BeginErrorReadLine();
                    string line;
                    while ((line = probe.StandardOutput.ReadLine()) != null)
                    {
                        // pts_time,pos,flags; key frames carry K in their flags
                        string[] fields = line.Split(',');
                        long pos;
                        if (fields.Length < 3 || !Int64.TryParse(fields[1], NumberStyles.Integer, CultureInfo.InvariantCulture, out pos))
                            continue;
                        if (fields[2].Contains("K") && fields[0] != "N/A")
                            writer.WriteLine(fields[0] + "\t" + fields[1]);
                        if (length > 0)
                            Progress = Math.Min(99, pos * 100.0 / length);
                    }
                    probe.WaitForExit();
                    _probe = null;
                    if (probe.ExitCode != 0 && !IsStopping)
                        throw new RecorderException(String.Format("The index of {0} could not be built (ffprobe exit code {1}).", SourceFilename, probe.ExitCode));
                }
                if (!IsStopping)
                {
                    Progress = FullProgress;
                    Logger.Log("Index built: " + indexFile);
                }
            }
            finally
            {
                _isIndexDone = true;
            }
        }
    }

    /// <summary>
    /// The first step of converting a dvr-ms recording. With one enabled chapter it writes that
    /// chapter; with several it writes the whole recording once and hands the chapter cuts (in 100 ns
    /// units, DvrMsSplitPoints) and flags (DvrMsCreateChapters) to the second step.
    /// </summary>
    public class DVRMS2AVIConvertGraph : ConvertGraph
    {
        public DVRMS2AVIConvertGraph(ApplicationSource application, VideoContainerType target, long[] splitPoints, bool useFrame, bool[] enabledSegments, string sourceFilename, string targetDirectory)
            : base(application, target, splitPoints, useFrame, enabledSegments, sourceFilename, targetDirectory)
        {
            DvrMsSplitPoints = new long[0];
            DvrMsCreateChapters = new bool[] { true };
        }

        public long[] DvrMsSplitPoints { get; private set; }

        public bool[] DvrMsCreateChapters { get; private set; }

        protected override List<Segment> CreateSegments()
        {
            if (IsOneChapterSplicing)
                return base.CreateSegments();
            DvrMsSplitPoints = SplitPointsInRefTime();
            bool[] chapters = new bool[SegmentCount()];
            for (int i = 0; i < chapters.Length; i++)
                chapters[i] = IsEnabled(i);
            DvrMsCreateChapters = chapters;
            List<Segment> whole = new List<Segment> { new Segment { Start = 0, End = -1 } };
            NameOutputs(whole, false);
            return whole;
        }
    }

    /// <summary>Recompresses a Windows Media file into the target folder; Configure builds it.</summary>
    public class WMVRecompressor : ConvertGraph
    {
        public WMVRecompressor(ApplicationSource application, long[] splitPoints, bool[] enabledSegments, string sourceFilename, string targetDirectory)
            : base(application, VideoContainerType.WMV, splitPoints, false, enabledSegments, sourceFilename, targetDirectory)
        {
        }

        public void Configure()
        {
            Build();
        }
    }

    /// <summary>Joins several sources, in order, into one output (FullPathToOutputFile or the first source's name).</summary>
    public class ConcatenateGraph : ConvertGraph
    {
        private readonly string[] _sources;

        public ConcatenateGraph(ApplicationSource application, VideoContainerType target, string[] sourceFilenames, string targetDirectory)
            : base(application, target, null, false, new bool[] { true }, sourceFilenames != null && sourceFilenames.Length > 0 ? sourceFilenames[0] : null, targetDirectory)
        {
            _sources = sourceFilenames ?? new string[0];
        }

        public string[] SourceFilenames
        {
            get { return _sources; }
        }

        protected override void ProbeSource()
        {
            double total = 0;
            foreach (string source in _sources)
            {
                SourceFilename = source;
                base.ProbeSource();
                total += SrcVideoProperty.Duration;
            }
            SrcVideoProperty.Duration = total;
            if (_sources.Length > 0)
                SourceFilename = _sources[0];
        }

        protected override void Convert()
        {
            string list = FFmpeg.WriteConcatList(_sources);
            try
            {
                RunFFmpeg("-f concat -safe 0 -i " + FFmpeg.Quote(list) + " " + GetEncodingArguments() + " " + FFmpeg.Quote(Segments[0].OutputFile), 0, SrcVideoProperty.Duration, SrcVideoProperty.Duration);
            }
            finally
            {
                File.Delete(list);
            }
        }
    }
}
