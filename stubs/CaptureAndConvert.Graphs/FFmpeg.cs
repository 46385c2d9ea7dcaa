// Stand-in for DirectShow's filter graph engine: runs Debian's ffmpeg/ffprobe (ffmpeg.exe and
// ffprobe.exe on PATH) for the conversion graphs.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using CaptureAndConvert.ManagedDirectShowLight;

namespace CaptureAndConvert.Graphs
{
    /// <summary>What ffprobe tells about a media file.</summary>
    internal class MediaProbe
    {
        public double Duration;
        public double FrameRate;
        public bool HasVideo;
        public bool HasAudio;
        public bool HasSubtitle;
    }

    internal static class FFmpeg
    {
        public const string FFMPEG_EXE_NAME = "ffmpeg.exe";
        public const string FFPROBE_EXE_NAME = "ffprobe.exe";
        private const int PROBE_TIMEOUT_MS = 60000;
        private const int ERROR_LINES_KEPT = 5;

        private static string _encoders;

        /// <summary>ffmpeg's list of encoders; MissingComponentException when ffmpeg.exe cannot be run.</summary>
        public static string GetEncoders()
        {
            if (_encoders == null)
            {
                try
                {
                    _encoders = RunAndRead(FFMPEG_EXE_NAME, "-hide_banner -encoders");
                }
                catch (Win32Exception ex)
                {
                    throw new MissingComponentException(String.Format("{0} could not be started: {1}", FFMPEG_EXE_NAME, ex.Message), FFMPEG_EXE_NAME);
                }
            }
            return _encoders;
        }

        public static bool HasEncoder(string name)
        {
            return GetEncoders().Contains(" " + name + " ");
        }

        public static MediaProbe Probe(string path)
        {
            string output;
            try
            {
                output = RunAndRead(FFPROBE_EXE_NAME, String.Format("-v error -show_entries format=duration:stream=codec_type,avg_frame_rate -of default=noprint_wrappers=1 \"{0}\"", path));
            }
            catch (Win32Exception ex)
            {
                throw new MissingComponentException(String.Format("{0} could not be started: {1}", FFPROBE_EXE_NAME, ex.Message), FFPROBE_EXE_NAME);
            }
            MediaProbe probe = new MediaProbe();
            foreach (string raw in output.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string line = raw.Trim();
                int eq = line.IndexOf('=');
                if (eq < 0) continue;
                string key = line.Substring(0, eq), value = line.Substring(eq + 1);
                switch (key)
                {
                    case "codec_type":
                        if (value == "video") probe.HasVideo = true;
                        else if (value == "audio") probe.HasAudio = true;
                        else if (value == "subtitle") probe.HasSubtitle = true;
                        break;
                    case "avg_frame_rate":
                        double rate = ParseRate(value);
                        if (probe.FrameRate <= 0 && rate > 0) probe.FrameRate = rate;
                        break;
                    case "duration":
                        Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out probe.Duration);
                        break;
                }
            }
            return probe;
        }

        private static double ParseRate(string value)
        {
            string[] parts = value.Split('/');
            double num, den = 1;
            if (!Double.TryParse(parts[0], NumberStyles.Float, CultureInfo.InvariantCulture, out num))
                return 0;
            if (parts.Length > 1 && (!Double.TryParse(parts[1], NumberStyles.Float, CultureInfo.InvariantCulture, out den) || den == 0))
                return 0;
            return num / den;
        }

        private static string RunAndRead(string exe, string arguments)
        {
            using (Process p = new Process())
            {
                p.StartInfo.FileName = exe;
                p.StartInfo.Arguments = arguments;
                p.StartInfo.UseShellExecute = false;
                p.StartInfo.CreateNoWindow = true;
                p.StartInfo.RedirectStandardOutput = true;
                p.StartInfo.RedirectStandardError = true;
                p.Start();
                p.ErrorDataReceived += delegate { };
                p.BeginErrorReadLine();
                string output = p.StandardOutput.ReadToEnd();
                if (!p.WaitForExit(PROBE_TIMEOUT_MS))
                {
                    try { p.Kill(); } catch (Exception) { }
                }
                return output;
            }
        }

        /// <summary>
        /// One ffmpeg run. Progress reports the seconds of output written so far; Kill ends it early.
        /// </summary>
        public class Run
        {
            private readonly Process _process = new Process();
            private readonly List<string> _lastErrors = new List<string>();

            public Run(string arguments)
            {
                Arguments = "-hide_banner -nostdin -y -nostats -progress pipe:1 " + arguments;
            }

            public string Arguments { get; private set; }

            public Action<double> Progress;

            public string LastError
            {
                get { lock (_lastErrors) return String.Join(Environment.NewLine, _lastErrors.ToArray()); }
            }

            /// <summary>Runs ffmpeg to its end; returns its exit code.</summary>
            public int Execute()
            {
                _process.StartInfo.FileName = FFMPEG_EXE_NAME;
                _process.StartInfo.Arguments = Arguments;
                _process.StartInfo.UseShellExecute = false;
                _process.StartInfo.CreateNoWindow = true;
                _process.StartInfo.RedirectStandardOutput = true;
                _process.StartInfo.RedirectStandardError = true;
                _process.OutputDataReceived += OnOutput;
                _process.ErrorDataReceived += OnError;
                try
                {
                    _process.Start();
                }
                catch (Win32Exception ex)
                {
                    throw new MissingComponentException(String.Format("{0} could not be started: {1}", FFMPEG_EXE_NAME, ex.Message), FFMPEG_EXE_NAME);
                }
                _process.BeginOutputReadLine();
                _process.BeginErrorReadLine();
                _process.WaitForExit();
                int code = _process.ExitCode;
                _process.Dispose();
                return code;
            }

            public void Kill()
            {
                try
                {
                    if (!_process.HasExited)
                        _process.Kill();
                }
                catch (Exception) { }
            }

            private void OnOutput(object sender, DataReceivedEventArgs e)
            {
                // -progress prints key=value lines; out_time_us (out_time_ms in older builds) is in microseconds.
                if (e.Data == null) return;
                string line = e.Data.Trim();
                long micro;
                if ((line.StartsWith("out_time_us=") || line.StartsWith("out_time_ms=")) &&
                    Int64.TryParse(line.Substring(12), NumberStyles.Integer, CultureInfo.InvariantCulture, out micro) && micro >= 0)
                {
                    Action<double> progress = Progress;
                    if (progress != null)
                        progress(micro / 1000000.0);
                }
            }

            private void OnError(object sender, DataReceivedEventArgs e)
            {
                if (String.IsNullOrEmpty(e.Data)) return;
                lock (_lastErrors)
                {
                    _lastErrors.Add(e.Data);
                    if (_lastErrors.Count > ERROR_LINES_KEPT)
                        _lastErrors.RemoveAt(0);
                }
            }
        }

        /// <summary>A path as an ffmpeg argument.</summary>
        public static string Quote(string path)
        {
            return "\"" + LocalPath(path).Replace("\"", "\\\"") + "\"";
        }

        /// <summary>The path with this system's separators (callers write Windows paths; MONO_IOMAP maps them for .NET only).</summary>
        public static string LocalPath(string path)
        {
            return Path.DirectorySeparatorChar == '/' ? path.Replace('\\', '/') : path;
        }

        public static string Seconds(double seconds)
        {
            return seconds.ToString("0.###", CultureInfo.InvariantCulture);
        }

        /// <summary>Writes a list file for ffmpeg's concat demuxer.</summary>
        public static string WriteConcatList(IEnumerable<string> files)
        {
            string listFile = Path.Combine(Path.GetTempPath(), "cac_concat_" + Guid.NewGuid().ToString("N") + ".txt");
            using (StreamWriter w = new StreamWriter(listFile))
            {
                foreach (string file in files)
                    w.WriteLine("file '" + Path.GetFullPath(LocalPath(file)).Replace("'", "'\\''") + "'");
            }
            return listFile;
        }
    }
}
