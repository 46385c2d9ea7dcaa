/*
 * Shared custom DateTime format strings. Each STAMP form is a 24-hour digit run with no separators
 * (14, 12 or 8 digits), and its DISPLAY twin adds slashes, a comma and colons.
 */
using System;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.Api.Client.Models;

namespace ElvaRia.Library.Components.Host
{
    internal class DateTimeFormats
    {
        public const String LONG_STAMP = "yyyyMMddHHmmss";
        public const String LONG_DISPLAY = "yyyy/MM/dd, HH:mm:ss";
        public const String MIDDLE_STAMP = "yyyyMMddHHmm";
        public const String MIDDLE_DISPLAY = "yyyy/MM/dd, HH:mm";
        public const String SHORT_STAMP = "yyyyMMdd";
        public const String SHORT_DISPLAY = "yyyy/MM/dd";
    }
}
