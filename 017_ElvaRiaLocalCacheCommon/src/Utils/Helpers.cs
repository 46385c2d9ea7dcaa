using System;
using System.Text;

namespace ElvaRia.LocalCache.Common.Utils
{
    public static class Helpers
    {
        public static string Base64Decode(string base64EncodedData)
        {
            return Encoding.UTF8.GetString(Convert.FromBase64String(base64EncodedData));
        }

        /// <summary>
        /// 536870912 gives "512 MB"; 1536 gives "1.5 KB".
        /// </summary>
        public static string BytesToHuman(this long bytes)
        {
            string[] units = { "B", "KB", "MB", "GB", "TB" };
            double value = bytes;
            var unit = 0;
            while (Math.Abs(value) >= 1024 && unit < units.Length - 1)
            {
                value /= 1024;
                unit++;
            }
            return value.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture) + " " + units[unit];
        }
    }
}
