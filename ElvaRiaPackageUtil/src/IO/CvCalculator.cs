using System;
using System.Drawing;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// Checksums (MD5 as 32 hex digits or as the Guid of those digits) and media probing through ffprobe.
    /// </summary>
    public class CvCalculator : IDisposable
    {
        public CvCalculator()
        {
        }

        ~CvCalculator()
        {
            this.Dispose(false);
        }

        public string MD5CalcFile(string path)
        {
            using (FileStream fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                return Md5Hex(fs);
        }

        /// <summary>
        /// MD5 of the UTF-8 bytes as 32 hex digits (parses as a Guid).
        /// </summary>
        public string Md5CalcStr(string s)
        {
            using (MD5 md5 = MD5.Create())
                return ToHex(md5.ComputeHash(Encoding.UTF8.GetBytes(s ?? string.Empty)));
        }

        /// <summary>
        /// MD5 from the stream's current position to its end, as new Guid(hex): ToString("N") gives
        /// the digits of MD5CalcFile.
        /// </summary>
        public Guid MD5Calc(Stream stream)
        {
            return new Guid(Md5Hex(stream));
        }

        public Guid MD5CalcFileToGuid(string path)
        {
            return new Guid(MD5CalcFile(path));
        }

        /// <summary>
        /// Seconds, 0 when unknown.
        /// </summary>
        public double CalculateVideoDuration(string path)
        {
            FFTool.MediaInfo info = FFTool.Probe(path);
            return info != null && info.HasVideo ? info.Duration : 0;
        }

        /// <summary>
        /// Seconds, 0 when unknown.
        /// </summary>
        public double CalculateAudioDuration(string path)
        {
            FFTool.MediaInfo info = FFTool.Probe(path);
            return info != null && info.HasAudio ? info.Duration : 0;
        }

        /// <summary>
        /// Size.Empty when unknown.
        /// </summary>
        public Size CalculateVideoFrameSize(string path)
        {
            FFTool.MediaInfo info = FFTool.Probe(path);
            return info != null && info.Width > 0 && info.Height > 0 ? new Size(info.Width, info.Height) : Size.Empty;
        }

        /// <summary>
        /// Display width / height, -1 when unknown.
        /// </summary>
        public double CalculateVideoAspectRatio(string path)
        {
            FFTool.MediaInfo info = FFTool.Probe(path);
            if (info == null || info.Height <= 0)
                return -1;
            string[] dar = (info.DisplayAspectRatio ?? string.Empty).Split(':');
            double w, h;
            if (dar.Length == 2 && double.TryParse(dar[0], out w) && double.TryParse(dar[1], out h) && w > 0 && h > 0)
                return w / h;
            return (double)info.Width / info.Height;
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
        }

        private static string Md5Hex(Stream stream)
        {
            using (MD5 md5 = MD5.Create())
                return ToHex(md5.ComputeHash(stream));
        }

        private static string ToHex(byte[] hash)
        {
            return BitConverter.ToString(hash).Replace("-", string.Empty);
        }
    }
}
