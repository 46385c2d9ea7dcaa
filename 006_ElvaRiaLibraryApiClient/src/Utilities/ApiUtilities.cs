/*
 * Builds a user agent from the entry program's product version and a description of the operating
 * system, caching both in static fields.
 */
using System;
using System.Diagnostics;
using System.Management;
using System.Reflection;

namespace ElvaRia.Library.Api.Client.Utilities
{
    public class ApiUtilities
    {
        #region Fields

        private static string _publisherVersion;
        private static string _osVersion;

        #endregion

        #region Public

        public static string GetUserAgent()
        {
          // Caches only non-empty values, so a null or empty result is fetched again on the next
          // call.
          if (String.IsNullOrEmpty(_publisherVersion))
           {
             _publisherVersion = GetPublisherVersion();
           }

          if (String.IsNullOrEmpty(_osVersion))
          {
            _osVersion = GetOSVersion();
          }

            // For version 2.0.1 and OS text "X 10.0" this gives "Publisher/2.0.1 (X 10.0)".
            return String.Format("Publisher/{0} ({1})", _publisherVersion, _osVersion);
        }

        #endregion

        #region Private Methods

        private static string GetOSVersion()
        {
            string osString = Environment.OSVersion.VersionString;

            try
            {
              var osQuery = new ManagementClass("Win32_OperatingSystem");
              // Uses the first instance WMI returns; if there is none or the query throws, the
              // Environment.OSVersion text is returned.
              foreach (var os in osQuery.GetInstances())
              {
                return String.Format("{0} {1}", os.GetPropertyValue("Caption"), os.GetPropertyValue("Version"));
              }
            }
            catch (Exception)
            {
            }

            return osString;
        }

        private static string GetPublisherVersion()
        {
            var ver = "Unknown";
            try
            {
                // Any exception here, including a null entry assembly, leaves "Unknown".
                ver = FileVersionInfo.GetVersionInfo(Assembly.GetEntryAssembly().Location).ProductVersion;
            }
            catch (Exception)
            {

            }

            return ver;
        }
        #endregion
    }
}
