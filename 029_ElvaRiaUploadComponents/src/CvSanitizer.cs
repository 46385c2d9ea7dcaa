/*
 * Strips unwanted characters from text with two regular-expression filters; both keep tab, line
 * feed and carriage return.
 */
using System.Text.RegularExpressions;

namespace ElvaRia.Upload.Components 
{
    public class CvSanitizer
    {
        /// <summary>
        /// Keeps only printable ASCII 0x20–0x7E plus tab, LF and CR, so "café" becomes "caf". A
        /// null input throws here instead of being returned.
        /// </summary>
        public static string RemoveNonAsciiEscape(string content)
        {
           return Regex.Replace(content, @"[^\u0020-\u007E\u0009\u000A\u000D]", string.Empty);
        }
        
        public static string RemoveAsciiControlCharacters(string content)
        {
            if (string.IsNullOrEmpty(content)) {
                return content;
            }
            // remove Control Characters except "\t" "\r" "\n"
            return Regex.Replace(content, @"[\u0000-\u0008\u000B-\u000C\u000E-\u001F\u007F]", string.Empty);
        }
    }
}
