/*
 * Builds online share and local-cache dashboard URLs from Resources.OnlineUrl and pulls the
 * tracking code back out of a home link.
 */
using System;

namespace ElvaRia
{
    public class OnlineLinkUtil
    {
        private static System.Globalization.CultureInfo _cultureInfo;

        public static string GetOnlineLink(string trackingCode)
        {
            // The culture is built once from configuration and reused, but both current cultures
            // are set again on every call.
            if (_cultureInfo == null)
            {
                LoadCultureInfo();
            }

            System.Windows.Forms.Application.CurrentCulture = _cultureInfo;
            System.Threading.Thread.CurrentThread.CurrentUICulture = _cultureInfo;

            // Both parts are trimmed before joining.
            return string.Format("{0}/Share/Play?p={1}", ElvaRia.Resources.OnlineUrl.Trim(), trackingCode.Trim());
        }

        public static string GetLocalCacheOnlineDashboardUrl()
        {
            return string.Format("{0}/settings/local-cache", ElvaRia.Resources.OnlineUrl.Trim());
        }


        public static string GetTrackingCode(string homeLink)
        {
            string trackingCode = null;
            if (!string.IsNullOrEmpty(homeLink))
            {
                int index = homeLink.IndexOf("/?p=");
                // The marker must not start the link. The code is everything after its four
                // characters, trimmed, or null if there is no marker.
                if (index > 0)
                {
                    trackingCode = homeLink.Substring(index + 4).Trim();
                }
            }
            return trackingCode;
        }

        private static void LoadCultureInfo()
        {
            _cultureInfo = new System.Globalization.CultureInfo(ElvaRia.Components.Configuration.CConfig.ElvaRia.Culture);
        }
    }
}
