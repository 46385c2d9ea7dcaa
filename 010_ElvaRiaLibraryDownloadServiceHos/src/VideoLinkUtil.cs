using System;

namespace ElvaRia.Library.DownloadService.Host
{
    /// <summary>
    /// Online play links of Push-To videos, on the online site of the library's country.
    /// </summary>
    public static class VideoLinkUtil
    {
        /// <summary>
        /// The play link of the tracking code on the site that VideoOnlineLinks ("AUS:https://...;GBR:...")
        /// gives for the country code; null for a country without a site.
        /// </summary>
        public static Uri GetVideoLink(string trackingCode, string countryCode)
        {
            foreach (var entry in Properties.Settings.Default.VideoOnlineLinks.Split(';'))
            {
                var pair = entry.Split(new[] { ':' }, 2);
                if (pair.Length == 2 && string.Equals(pair[0].Trim(), countryCode, StringComparison.OrdinalIgnoreCase))
                    return new Uri(string.Format("{0}/Share/Play?p={1}", pair[1].Trim().TrimEnd('/'), Uri.EscapeDataString(trackingCode.Trim())));
            }
            return null;
        }
    }
}
