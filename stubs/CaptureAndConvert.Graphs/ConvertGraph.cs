// Stand-in for CaptureAndConvert's DirectShow conversion graph: the same members and callbacks,
// but each output is written by Debian's ffmpeg (ffmpeg.exe on PATH).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Threading;
using CaptureAndConvert.ManagedDirectShowLight;
using CaptureAndConvert.Utilities;

namespace CaptureAndConvert.Graphs
{
    /// <summary>Properties of the source video that the graph found.</summary>
    public class SourceVideoProperty
    {
        public SubtitleEncodingType SubtitleType { get; set; }
        public double Duration { get; set; }
        public double FrameRate { get; set; }
        public bool HasVideo { get; set; }
        public bool HasAudio { get; set; }
        public bool HasSubtitle { get; set; }
    }

    /// <summary>
    /// Converts a source file into the target container. Split points cut the source into segments
    /// (100 ns units, or frames when useFrame is set); each enabled segment gives one output file.
    /// Build checks the source and the encoders, Start runs the conversion on its own thread and ends
    /// with CompleteCallback (also after Stop) or FailureCallback. Progress runs from 0 to 1.
    /// </summary>
    public class ConvertGraph : IDisposable
    {
        public const int EC_COMPLETE = 0x01;
        public const int EC_ERRORABORT = 0x03;
        private const double TICKS_PER_SECOND = 10000000.0;
        private const int DEFAULT_WMV_BITRATE_KBPS = 1000;

        /// <summary>A part of the source written to one output file; End below 0 means to the end.</summary>
        protected class Segment
        {
            public double Start;
            public double End;
            public string OutputFile;
            public double Length(double total) { return (End < 0 ? total : End) - Start; }
        }

        private readonly object _sync = new object();
        private Thread _worker;
        private FFmpeg.Run _currentRun;
        private volatile bool _stopping;
        private volatile GraphState _state = GraphState.Stopped;
        private double _progress;
        private bool _built;
        private string _targetFileExtension;
        private string[] _outputFiles = new string[0];
        protected List<Segment> Segments = new List<Segment>();

        public ConvertGraph(ApplicationSource application, VideoContainerType target, long[] splitPoints, bool useFrame, bool[] enabledSegments, string sourceFilename, string targetDirectory)
        {
            Application = application;
            TargetContainer = target;
            SplitPoints = splitPoints ?? new long[0];
            UseFrame = useFrame;
            EnabledSegments = enabledSegments;
            SourceFilename = sourceFilename;
            TargetDirectory = targetDirectory;
            SrcVideoProperty = new SourceVideoProperty();
            H264EncoderInUse = H264Encoder.DefaultAVC;
            MP4Profile = MP4Profiles.High;
        }

        #region Settings

        public ApplicationSource Application { get; private set; }
        public VideoContainerType TargetContainer { get; private set; }
        public long[] SplitPoints { get; private set; }
        public bool UseFrame { get; private set; }
        public bool[] EnabledSegments { get; private set; }
        public string SourceFilename { get; protected set; }
        public string TargetDirectory { get; set; }

        /// <summary>Extension of the output files; by default that of the target container.</summary>
        public string TargetFileExtension
        {
            get { return _targetFileExtension ?? DefaultExtension(); }
            set { _targetFileExtension = value; }
        }

        /// <summary>Names for the outputs, one per enabled segment (optional).</summary>
        public List<string> FullPathToOutputFiles { get; set; }

        /// <summary>Name for a single output (optional).</summary>
        public string FullPathToOutputFile { get; set; }

        public H264Encoder H264EncoderInUse { get; set; }
        public MP4Profiles MP4Profile { get; set; }
        public WMVProfiles WMProfile { get; set; }
        /// <summary>A Windows Media profile file (.prx); its name is kept, its content is not read by ffmpeg.</summary>
        public string WmvProfileFile { get; set; }
        public int UserVideoBitrateKBPS { get; set; }
        /// <summary>Also write the source's first subtitle stream next to each output as .srt.</summary>
        public bool DecodeSubtitle { get; set; }
        public SourceVideoProperty SrcVideoProperty { get; private set; }

        #endregion

        #region Callbacks and state

        public OnComplete CompleteCallback { get; set; }
        public OnEvent EventCallback { get; set; }
        public OnFailure FailureCallback { get; set; }

        public double Progress
        {
            get { lock (_sync) return _progress; }
            protected set { lock (_sync) _progress = value; }
        }

        public GraphState State
        {
            get { return _state; }
            protected set { _state = value; }
        }

        public bool IsStopping
        {
            get { return _stopping; }
        }

        /// <summary>At most one enabled segment: the graph writes a single output.</summary>
        public bool IsOneChapterSplicing
        {
            get
            {
                int enabled = 0;
                for (int i = 0; i < SegmentCount(); i++)
                    if (IsEnabled(i)) enabled++;
                return enabled <= 1;
            }
        }

        /// <summary>The files written, one per enabled segment (empty until Build).</summary>
        public string[] OutputFiles
        {
            get { return _outputFiles; }
        }

        #endregion

        #region Build, Start, Stop

        /// <summary>Checks the source and the encoders and works out the segments and output names.</summary>
        public virtual void Build()
        {
            if (State == GraphState.Disposed || State == GraphState.Disposing)
                throw new ObjectDisposedException(GetType().Name);
            Logger.Log(String.Format("{0}: building {1} -> {2}", GetType().Name, SourceFilename, TargetContainer));
            CheckEncoders();
            ProbeSource();
            if (!String.IsNullOrEmpty(TargetDirectory) && !Directory.Exists(FFmpeg.LocalPath(TargetDirectory)))
                Directory.CreateDirectory(FFmpeg.LocalPath(TargetDirectory));
            Segments = CreateSegments();
            List<string> outputs = new List<string>();
            foreach (Segment segment in Segments)
                outputs.Add(segment.OutputFile);
            _outputFiles = outputs.ToArray();
            _built = true;
        }

        public virtual void Start()
        {
            if (!_built)
                Build();
            _stopping = false;
            Progress = 0;
            State = GraphState.Running;
            _worker = new Thread(Work);
            _worker.IsBackground = true;
            _worker.Name = GetType().Name;
            _worker.Start();
        }

        /// <summary>Ends a running conversion (its CompleteCallback still fires); the graph then stands stopped.</summary>
        public virtual void Stop()
        {
            _stopping = true;
            FFmpeg.Run run;
            lock (_sync) run = _currentRun;
            if (run != null)
                run.Kill();
            Thread worker = _worker;
            if (worker != null && worker != Thread.CurrentThread)
                worker.Join();
            if (State == GraphState.Running)
                State = GraphState.Stopped;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (State == GraphState.Disposed)
                return;
            State = GraphState.Disposing;
            if (disposing)
            {
                _stopping = true;
                FFmpeg.Run run;
                lock (_sync) run = _currentRun;
                if (run != null)
                    run.Kill();
                Thread worker = _worker;
                if (worker != null && worker != Thread.CurrentThread)
                    worker.Join();
            }
            State = GraphState.Disposed;
        }

        #endregion

        #region Work

        private void Work()
        {
            Exception failure = null;
            try
            {
                Convert();
                if (!_stopping)
                {
                    Progress = FullProgress;
                    Logger.Log(String.Format("{0}: done, {1} output(s).", GetType().Name, OutputFiles.Length));
                }
            }
            catch (Exception ex)
            {
                if (!_stopping)
                    failure = ex;
            }
            if (failure != null)
            {
                Logger.Log(String.Format("{0}: failed. {1}", GetType().Name, failure.Message));
                Fire(EC_ERRORABORT, failure.HResult, 0);
                OnFailure failed = FailureCallback;
                if (failed != null)
                {
                    failed(failure);
                    return;
                }
            }
            else if (!_stopping)
            {
                Fire(EC_COMPLETE, 0, 0);
            }
            OnComplete complete = CompleteCallback;
            if (complete != null)
                complete();
        }

        private void Fire(int code, int p1, int p2)
        {
            OnEvent ev = EventCallback;
            if (ev != null)
                ev(code, p1, p2);
        }

        /// <summary>The Progress of a finished run.</summary>
        protected virtual double FullProgress
        {
            get { return 1.0; }
        }

        /// <summary>Writes every segment; runs on the graph's thread.</summary>
        protected virtual void Convert()
        {
            double total = 0;
            foreach (Segment segment in Segments)
                total += segment.Length(SrcVideoProperty.Duration);
            double done = 0;
            foreach (Segment segment in Segments)
            {
                if (_stopping) return;
                double length = segment.Length(SrcVideoProperty.Duration);
                string input = (segment.Start > 0 ? "-ss " + FFmpeg.Seconds(segment.Start) + " " : "") + "-i " + FFmpeg.Quote(SourceFilename);
                string range = segment.End >= 0 ? "-t " + FFmpeg.Seconds(length) + " " : "";
                RunFFmpeg(input + " " + range + GetEncodingArguments() + " " + FFmpeg.Quote(segment.OutputFile), done, length, total);
                if (DecodeSubtitle && SrcVideoProperty.HasSubtitle && !_stopping)
                    RunFFmpeg(input + " " + range + "-map 0:s:0 -f srt " + FFmpeg.Quote(Path.ChangeExtension(segment.OutputFile, Constants.FILE_EXTENSION_SRT)), done + length, 0, total);
                done += length;
            }
        }

        /// <summary>Runs ffmpeg, mapping its position into Progress; throws RecorderException when it fails.</summary>
        protected void RunFFmpeg(string arguments, double doneBefore, double length, double total)
        {
            FFmpeg.Run run = new FFmpeg.Run(arguments);
            run.Progress = seconds =>
            {
                if (total > 0)
                    Progress = Math.Min(0.99, (doneBefore + Math.Min(seconds, length)) / total);
            };
            lock (_sync) _currentRun = run;
            Logger.Log("ffmpeg " + run.Arguments);
            int exitCode;
            try
            {
                if (_stopping) return;
                exitCode = run.Execute();
            }
            finally
            {
                lock (_sync) _currentRun = null;
            }
            if (exitCode != 0 && !_stopping)
                throw new RecorderException(String.Format("ffmpeg failed (exit code {0}). {1}", exitCode, run.LastError));
        }

        #endregion

        #region Helpers

        protected virtual void CheckEncoders()
        {
            FFmpeg.GetEncoders();
            if (IsH264Target() && !FFmpeg.HasEncoder("libx264"))
                throw new MissingComponentException("No H.264 encoder is installed.", String.Format("H.264 encoder ({0})", H264EncoderInUse));
        }

        /// <summary>Reads duration, frame rate and streams of the source.</summary>
        protected virtual void ProbeSource()
        {
            if (String.IsNullOrEmpty(SourceFilename) || !File.Exists(FFmpeg.LocalPath(SourceFilename)))
                throw new RecorderException("Cannot find the source file: " + SourceFilename, unchecked((int)0x80070002));
            MediaProbe probe = FFmpeg.Probe(SourceFilename);
            if (!probe.HasVideo && !probe.HasAudio && !probe.HasSubtitle)
                throw new UnsupportedSourceException(" No audio or video stream could be read from " + Path.GetFileName(SourceFilename) + ".");
            SrcVideoProperty.Duration = probe.Duration;
            SrcVideoProperty.FrameRate = probe.FrameRate;
            SrcVideoProperty.HasVideo = probe.HasVideo;
            SrcVideoProperty.HasAudio = probe.HasAudio;
            SrcVideoProperty.HasSubtitle = probe.HasSubtitle;
            SrcVideoProperty.SubtitleType = SubtitleEncodingType.UTF8;
        }

        protected int SegmentCount()
        {
            return SplitPoints.Length + 1;
        }

        protected bool IsEnabled(int segment)
        {
            if (EnabledSegments == null || EnabledSegments.Length == 0)
                return true;
            return segment < EnabledSegments.Length && EnabledSegments[segment];
        }

        /// <summary>A split point in seconds.</summary>
        protected double ToSeconds(long point)
        {
            if (UseFrame)
                return SrcVideoProperty.FrameRate > 0 ? point / SrcVideoProperty.FrameRate : 0;
            return point / TICKS_PER_SECOND;
        }

        /// <summary>The split points in 100 ns units.</summary>
        protected long[] SplitPointsInRefTime()
        {
            long[] result = new long[SplitPoints.Length];
            for (int i = 0; i < SplitPoints.Length; i++)
                result[i] = (long)(ToSeconds(SplitPoints[i]) * TICKS_PER_SECOND);
            return result;
        }

        protected virtual List<Segment> CreateSegments()
        {
            List<Segment> segments = new List<Segment>();
            int count = SegmentCount();
            for (int i = 0; i < count; i++)
            {
                if (!IsEnabled(i)) continue;
                segments.Add(new Segment
                {
                    Start = i == 0 ? 0 : ToSeconds(SplitPoints[i - 1]),
                    End = i == count - 1 ? -1 : ToSeconds(SplitPoints[i])
                });
            }
            NameOutputs(segments, segments.Count > 1);
            return segments;
        }

        /// <summary>Names outputs from FullPathToOutputFiles/FullPathToOutputFile, else after the source in the target folder.</summary>
        protected void NameOutputs(List<Segment> segments, bool numbered)
        {
            string dir = String.IsNullOrEmpty(TargetDirectory) ? Path.GetDirectoryName(FFmpeg.LocalPath(SourceFilename)) : FFmpeg.LocalPath(TargetDirectory);
            string name = Path.GetFileNameWithoutExtension(FFmpeg.LocalPath(SourceFilename));
            for (int i = 0; i < segments.Count; i++)
            {
                string path;
                if (FullPathToOutputFiles != null && i < FullPathToOutputFiles.Count && !String.IsNullOrEmpty(FullPathToOutputFiles[i]))
                    path = FullPathToOutputFiles[i];
                else if (segments.Count == 1 && !String.IsNullOrEmpty(FullPathToOutputFile))
                    path = FullPathToOutputFile;
                else
                {
                    path = Path.Combine(dir, name + (numbered ? "_" + (i + 1).ToString(CultureInfo.InvariantCulture) : "") + TargetFileExtension);
                    if (String.Equals(Path.GetFullPath(path), Path.GetFullPath(FFmpeg.LocalPath(SourceFilename)), StringComparison.OrdinalIgnoreCase))
                        path = Path.Combine(dir, name + "_1" + TargetFileExtension);
                }
                segments[i].OutputFile = FFmpeg.LocalPath(path);
            }
        }

        protected bool IsH264Target()
        {
            return (TargetContainer == VideoContainerType.MP4 || TargetContainer == VideoContainerType.Single) && !IsAudioOnlyMp4();
        }

        private bool IsAudioOnlyMp4()
        {
            return Application == ApplicationSource.AvcM4a || String.Equals(_targetFileExtension, Constants.FILE_EXTENSION_M4A, StringComparison.OrdinalIgnoreCase);
        }

        protected virtual string DefaultExtension()
        {
            switch (TargetContainer)
            {
                case VideoContainerType.Avi: return ".avi";
                case VideoContainerType.WMV: return ".wmv";
                case VideoContainerType.MP4:
                case VideoContainerType.Single: return IsAudioOnlyMp4() ? Constants.FILE_EXTENSION_M4A : Constants.FILE_EXTENSION_MP4;
                case VideoContainerType.MP3: return Constants.FILE_EXTENSION_MP3;
                case VideoContainerType.MPEG: return ".mpg";
                case VideoContainerType.MPTS: return Constants.FILE_EXTENSION_TS;
                case VideoContainerType.m2ts: return ".m2ts";
                case VideoContainerType.wtv: return Constants.FILE_EXTENSION_SRT;
                case VideoContainerType.SAMI: return Constants.FILE_EXTENSION_SRT;
                case VideoContainerType.KEYFRAME: return Constants.FILE_EXTENSION_SUB;
                default: return Constants.FILE_EXTENSION_MP4;
            }
        }

        /// <summary>ffmpeg's output options for the target container.</summary>
        protected virtual string GetEncodingArguments()
        {
            switch (TargetContainer)
            {
                case VideoContainerType.Avi:
                    return "-map 0:v:0? -map 0:a:0? -c:v mpeg4 -q:v 4 -c:a libmp3lame -q:a 4 -f avi";
                case VideoContainerType.WMV:
                    return String.Format(CultureInfo.InvariantCulture, "-map 0:v:0? -map 0:a:0? -c:v wmv2 -b:v {0}k -c:a wmav2 -b:a 128k -f asf", WmvBitrateKbps());
                case VideoContainerType.MP4:
                case VideoContainerType.Single:
                    if (IsAudioOnlyMp4())
                        return "-vn -map 0:a:0 -c:a aac -b:a 128k -f ipod";
                    return "-map 0:v:0? -map 0:a:0? -c:v libx264 -preset veryfast -pix_fmt yuv420p " + Mp4VideoOptions() + " -c:a aac -b:a 128k -ac 2 -movflags +faststart -f mp4";
                case VideoContainerType.MP3:
                    return "-vn -map 0:a:0 -c:a libmp3lame -q:a 2 -f mp3";
                case VideoContainerType.MPEG:
                    return "-map 0:v:0? -map 0:a:0? -c:v mpeg2video -q:v 3 -c:a mp2 -b:a 192k -f vob";
                case VideoContainerType.MPTS:
                    return "-map 0 -c copy -f mpegts";
                case VideoContainerType.m2ts:
                    return "-map 0 -c copy -f mpegts -mpegts_m2ts_mode 1";
                case VideoContainerType.KEYFRAME:
                    return "-map 0:s:0 -c:s dvdsub -f vob";
                default: // wtv (subtitles of a recording) and SAMI: subtitles as SubRip
                    return "-map 0:s:0 -f srt";
            }
        }

        private int WmvBitrateKbps()
        {
            if (UserVideoBitrateKBPS > 0)
                return UserVideoBitrateKBPS;
            switch (WMProfile)
            {
                case WMVProfiles.WMVProfile_HD_VC1_5_Mbps: return 5000;
                case WMVProfiles.WMVProfile_MBR_VC1_1_Mbps: return 1000;
                case WMVProfiles.WMVProfile_MBR_VC1_750_Kbps: return 750;
                case WMVProfiles.WMVProfile_MBR_VC1_300_Kbps: return 300;
                default: return DEFAULT_WMV_BITRATE_KBPS;
            }
        }

        /// <summary>Frame height, bitrate and H.264 profile of each MP4 profile ("LC" = low complexity, baseline).</summary>
        private string Mp4VideoOptions()
        {
            int height, kbps;
            bool lowComplexity = false;
            switch (MP4Profile)
            {
                case MP4Profiles.Mobile240: height = 240; kbps = 400; break;
                case MP4Profiles.MobilePhone240LC: height = 240; kbps = 400; lowComplexity = true; break;
                case MP4Profiles.Mobile360: height = 360; kbps = 700; break;
                case MP4Profiles.MobilePhone360LC: height = 360; kbps = 700; lowComplexity = true; break;
                case MP4Profiles.Classroom480: height = 480; kbps = 1200; break;
                case MP4Profiles.Classroom480LC: height = 480; kbps = 1200; lowComplexity = true; break;
                case MP4Profiles.Classroom720: height = 720; kbps = 2500; break;
                case MP4Profiles.Headquarters720LC: height = 720; kbps = 2500; lowComplexity = true; break;
                case MP4Profiles.Headquarters1080: height = 1080; kbps = 5000; break;
                case MP4Profiles.Headquarters1080LC: height = 1080; kbps = 5000; lowComplexity = true; break;
                case MP4Profiles.HDEncode: height = 1080; kbps = 8000; break;
                case MP4Profiles.MP4Profile_H264_IPOD_960x640_896k_2Chan:
                    return "-vf scale=960:640 -b:v 896k -profile:v baseline";
                default: // High: the source size
                    return UserVideoBitrateKBPS > 0 ? String.Format(CultureInfo.InvariantCulture, "-b:v {0}k -profile:v high", UserVideoBitrateKBPS) : "-crf 23 -profile:v high";
            }
            if (UserVideoBitrateKBPS > 0)
                kbps = UserVideoBitrateKBPS;
            return String.Format(CultureInfo.InvariantCulture, "-vf \"scale=-2:min({0}\\,trunc(ih/2)*2)\" -b:v {1}k -profile:v {2}", height, kbps, lowComplexity ? "baseline" : "high");
        }

        #endregion
    }
}
