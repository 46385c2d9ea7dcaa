/*
 * Normalises every line break in a string to CRLF.
 */
using System;

namespace ElvaRia.Upload.Components.Extensions
{
    public static class StringExtension
    {
        public static string FormatLineBreak(this string text)
        {
            string formatted = text;

            // Null, empty or whitespace-only text comes back unchanged.
            if (!string.IsNullOrWhiteSpace(formatted))
            {
                // Order matters: CRLF first collapses to CR so it is not doubled, then lone LF
                // becomes CR, then each CR expands; "a\r\nb\nc" becomes "a\r\nb\r\nc".
                formatted = formatted.Replace("\r\n", "\r");
                formatted = formatted.Replace("\n", "\r");
                formatted = formatted.Replace("\r", "\r\n");
            }

            return formatted;
        }
    }
}
