using System;
using System.Diagnostics;
using System.Globalization;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// Runs ffprobe.exe / ffmpeg.exe (found on PATH) and returns what they print.
    /// </summary>
    internal static class FFTool
    {
        internal const string FFPROBE_EXE_NAME = "ffprobe.exe";
        internal const string FFMPEG_EXE_NAME = "ffmpeg.exe";
        private const int TIMEOUT_MS = 2 * 60 * 1000;

        /// <summary>
        /// Standard output of the tool, or null when it cannot be run, times out or fails.
        /// </summary>
        internal static string Run(string exe, string arguments)
        {
            try
            {
                ProcessStartInfo info = new ProcessStartInfo(exe, arguments)
                {
                    UseShellExecute = false,
                    CreateNoWindow = true,
                    RedirectStandardOutput = true,
                    RedirectStandardError = true
                };
                using (Process proc = Process.Start(info))
                {
                    var output = proc.StandardOutput.ReadToEndAsync();
                    var error = proc.StandardError.ReadToEndAsync();
                    if (!proc.WaitForExit(TIMEOUT_MS))
                    {
                        try { proc.Kill(); } catch (Exception) { }
                        return null;
                    }
                    proc.WaitForExit();
                    return proc.ExitCode == 0 ? output.Result : null;
                }
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Probe of a media file: format duration and, per stream kind, the first stream's values.
        /// </summary>
        internal class MediaInfo
        {
            internal double Duration;
            internal bool HasVideo;
            internal bool HasAudio;
            internal int Width;
            internal int Height;
            internal string DisplayAspectRatio;
        }

        internal static MediaInfo Probe(string path)
        {
            string text = Run(FFPROBE_EXE_NAME, string.Format(
                "-v error -show_entries format=duration:stream=codec_type,width,height,display_aspect_ratio -of default=nw=1 \"{0}\"", path));
            if (text == null)
                return null;
            MediaInfo info = new MediaInfo();
            string streamType = null;
            foreach (string line in text.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int eq = line.IndexOf('=');
                if (eq < 0)
                    continue;
                string name = line.Substring(0, eq).Trim();
                string value = line.Substring(eq + 1).Trim();
                bool firstVideo = streamType == "video" && info.Width == 0;
                switch (name)
                {
                    case "codec_type":
                        streamType = value;
                        if (value == "audio") info.HasAudio = true;
                        break;
                    case "width":
                        if (firstVideo) { info.HasVideo = true; int.TryParse(value, out info.Width); }
                        break;
                    case "height":
                        if (streamType == "video" && info.Height == 0) int.TryParse(value, out info.Height);
                        break;
                    case "display_aspect_ratio":
                        if (streamType == "video" && info.DisplayAspectRatio == null) info.DisplayAspectRatio = value;
                        break;
                    case "duration":
                        double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out info.Duration);
                        break;
                }
            }
            return info;
        }
    }
}
