// Stands in for the AutoEllipsis text-shortening library (Ellipsis.Compact) that 038 uses.
using System;
using System.Drawing;

namespace AutoEllipsis
{
    [Flags]
    public enum EllipsisFormat
    {
        None = 0,
        End = 1,
        Start = 2,
        Middle = 3,
        Path = 4,
        Word = 8
    }

    public static class Ellipsis
    {
        public const string EllipsisChars = "...";

        /// <summary>
        /// Shortens text so that it, with "...", fits width pixels in font; End cuts the tail
        /// (Start the head), Word cuts back to a word boundary.
        /// </summary>
        public static string Compact(string text, Graphics g, Font font, int width, EllipsisFormat options)
        {
            if (string.IsNullOrEmpty(text) || (options & EllipsisFormat.Middle) == 0 ||
                g.MeasureString(text, font).Width <= width)
                return text;

            bool fromStart = (options & EllipsisFormat.Middle) == EllipsisFormat.Start;
            for (int len = text.Length - 1; len > 0; len--)
            {
                string part = fromStart ? text.Substring(text.Length - len) : text.Substring(0, len);
                if ((options & EllipsisFormat.Word) != 0)
                {
                    int cut = fromStart ? part.IndexOf(' ') : part.LastIndexOf(' ');
                    if (cut > 0) part = fromStart ? part.Substring(cut + 1) : part.Substring(0, cut);
                }
                string candidate = fromStart ? EllipsisChars + part.TrimStart() : part.TrimEnd() + EllipsisChars;
                if (g.MeasureString(candidate, font).Width <= width)
                    return candidate;
            }
            return EllipsisChars;
        }
    }
}
