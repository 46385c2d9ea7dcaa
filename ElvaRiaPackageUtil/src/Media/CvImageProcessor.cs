using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;

namespace ElvaRiaPackageUtil
{
    public static class CvImageProcessor
    {
        /// <summary>
        /// Scales the image to fit within width x height, keeping its proportions, and saves it as JPEG.
        /// </summary>
        public static void ScaleToJpgImage(string src, string dst, int width, int height)
        {
            using (Image image = Image.FromFile(src))
            {
                double scale = Math.Min((double)width / image.Width, (double)height / image.Height);
                int w = Math.Max(1, (int)Math.Round(image.Width * scale));
                int h = Math.Max(1, (int)Math.Round(image.Height * scale));
                using (Bitmap bitmap = new Bitmap(w, h))
                {
                    using (Graphics g = Graphics.FromImage(bitmap))
                    {
                        g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                        g.DrawImage(image, 0, 0, w, h);
                    }
                    bitmap.Save(dst, ImageFormat.Jpeg);
                }
            }
        }

        /// <summary>
        /// Saves the frame at the given time (seconds) of the video as an image, grabbed with ffmpeg;
        /// the image format follows the file extension.
        /// </summary>
        public static void CreateFrameImage(string video, string image, double seconds)
        {
            string output = FFTool.Run(FFTool.FFMPEG_EXE_NAME, string.Format(CultureInfo.InvariantCulture,
                "-y -v error -ss {0:0.###} -i \"{1}\" -frames:v 1 \"{2}\"", Math.Max(0, seconds), video, image));
            if (output == null || !File.Exists(image))
                throw new IOException(string.Format("Cannot grab a frame at {0} s from {1}.", seconds, video));
        }
    }
}
