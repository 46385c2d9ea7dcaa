/*
 * Builds playback links for recorded videos and rewrites them to match a machine-wide auto-play
 * setting stored in the local-machine registry. Wireless links are assembled locally from string
 * templates filled with a host address and a record id. Home links are fetched through a new
 * CvHomeAdmin web object that uses the given user's proxy and name. The auto-play flag is read
 * from the registry on first use and cached in a field, and the link rewriters use it to strip or
 * force the "a=" query parameter. The instance owns a CvHomeUser created in the constructor, which
 * supplies the default host address and is released by Dispose.
 */
using System;

using System.Text.RegularExpressions;

using Microsoft.Win32;

using ElvaRia.Upload.Components.Controller.Database;

namespace ElvaRia.Upload.Components.Data
{
    public class LinkController : IDisposable
    {
        #region Auto Play Option
        /// <summary>
        /// Null means the registry has not been read yet. The getter fills it on first access and
        /// returns the cached value after that, so later registry changes made elsewhere are not
        /// seen by this instance.
        /// </summary>
        private bool? autoPlayEnabled = null;
        public bool AutoPlayEnabled
        {
            set
            {
                // The registry is written before the cache is updated, so if the write throws, the
                // cached value keeps its old state.
                SetAutoPlayEnableStatus(value);
                autoPlayEnabled = value;
            }
            get
            {
                if (!autoPlayEnabled.HasValue)
                {
                    autoPlayEnabled = GetAutoPlayEnableStatus();
                }

                return autoPlayEnabled.Value;
            }
        }

        /// <summary>
        /// Delegates directly to the shared rewriter, so a direct link gets the same "a=" handling
        /// as the src of an embedded link.
        /// </summary>
        public string GetDirectLinkWithAutoStartStartus(string directLink)
        {
            return GetLinkWithAutoStartStatus(directLink);
        }

        public string GetEmbeddedLinkWithAutoStartStatus(string embeddedLink)
        {
            string result = embeddedLink;
            Regex regex = new Regex("src\\s*=\\s*(?:\"(?<playerlink>[^\"]*)\"|(?<playerlink>\\S+))");
            Match match = regex.Match(embeddedLink);

            if (match.Success)
            {
                string playerlink = match.Groups["playerlink"].Value;
                string newDirectLink = GetLinkWithAutoStartStatus(playerlink);

                // If the rewriter returned the link unchanged, the original markup is returned as
                // is.
                if (newDirectLink != playerlink)
                {
                    // String.Replace swaps every occurrence of the captured text in the markup,
                    // not only the one inside the src attribute.
                    result = embeddedLink.Replace(playerlink, newDirectLink);
                }
            }

            return result;
        }

        private string GetLinkWithAutoStartStatus(string originalLink)
        {
            string result = originalLink;
            // The \b anchor stops a match inside a longer word such as "ba=". The value may
            // contain word characters and hyphens, and only the first match is used.
            Regex regex = new Regex("\\ba=(?<autoplay>[\\w\\-]+)");
            Match match = regex.Match(originalLink);

            if (match.Success)
            {
                string parameterValue = match.Groups["autoplay"].Value;

                if (AutoPlayEnabled)
                {
                    // By default, the player will auto play the clip. Remove the "a=XXXX" parameter.
                    result = originalLink.Replace("a=" + parameterValue, string.Empty);
                    // Example: "Player.htm?12&a=true" loses "a=true" and becomes "Player.htm?12&",
                    // and the trim then gives "Player.htm?12".
                    result = result.TrimEnd('&');
                }
                else
                {
                    // This user should click play manually
                    result = originalLink.Replace("a=" + parameterValue, "a=false");
                }
            }
            else if (!AutoPlayEnabled)
            {
                // With no existing parameter, "&a=false" is appended as is. For example,
                // "Player.htm?12" becomes "Player.htm?12&a=false".
                result = originalLink + "&a=false";
            }

            return result;
        }

        private bool GetAutoPlayEnableStatus()
        {
            // The key is opened read-only. A missing key, a missing value or a non-integer value
            // all fall through to the default of true below.
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia Home", false))
            {
                if (key != null)
                {
                    object regValue = key.GetValue("DisableOnlineVideoAutoPlay");

                    if (regValue != null)
                    {
                        int regProtValue = 0;

                        if (int.TryParse(regValue.ToString(), out regProtValue))
                        {
                            // A value of zero or less means enabled. For example, 1 gives false
                            // and 0 gives true.
                            return regProtValue <= 0;
                        }
                    }
                }
            }

            return true;
        }

        private void SetAutoPlayEnableStatus(bool enabled)
        {
            if (enabled)
            {
                // If auto play feature is enabled, you do not need to set value of registry to disable it
                using (RegistryKey key = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia Home", true))
                {
                    // A missing key already means enabled by default, so there is nothing to
                    // delete.
                    if (key != null)
                    {
                        if (key.GetValue("DisableOnlineVideoAutoPlay") != null)
                        {
                            key.DeleteValue("DisableOnlineVideoAutoPlay");
                        }
                    }
                }
            }
            else // Else, you need to set the value DisableOnlineVideoAutoPlay to disable this feature
            {
                // CreateSubKey opens the key for writing, or creates it first if it is absent, so
                // disabling works even on a machine that has no key yet.
                using (RegistryKey key = Registry.LocalMachine.CreateSubKey("SOFTWARE\\ElvaRia\\ElvaRia Home"))
                {
                    key.SetValue("DisableOnlineVideoAutoPlay", 1);
                }
            }
        }
        #endregion

        #region Data Members
        private bool disposed = false;
        private CvHomeUser usr;
        /// <summary>
        /// This field is never reassigned in this class, so every home link requests the MP4_240
        /// location.
        /// </summary>
        private DataLocations defaultOnlineLocation = DataLocations.MP4_240;
        #endregion

        #region IDisposable Members

        public bool Disposed
        {
            get { return disposed; }
        }

        public LinkController()
        {
            disposed = false;
            usr = new CvHomeUser();
        }

        /// <summary>
        /// When disposing is false, only the reference is dropped and the user object is not
        /// disposed. The disposed flag makes repeated calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing && usr != null)
                {
                    usr.Dispose();
                }
                usr = null;

                disposed = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        /// <summary>
        /// Returns the value of the first "p=" parameter, or null if there is none. For example,
        /// "x?p=ab-12&amp;a=1" gives "ab-12".
        /// </summary>
        public static string GetTrackingCode(string link)
        {
            Regex regex = new Regex("\\bp=(?<trackingCode>[\\w\\-]+)");
            Match match = regex.Match(link);

            if (match.Success)
            {
                return match.Groups["trackingCode"].Value;
            }

            return null;
        }

        public string GenerateWirelessLink(int intLocalRecordId, LinkType intLinkType)
        {
            // Returns null rather than an empty string when the owned user has no cache server
            // address.
            if (string.IsNullOrEmpty(usr.CacheServerAddress))
            {
                return null;
            }
            else
            {
                return GenerateWirelessLink(intLocalRecordId, intLinkType, usr.CacheServerAddress);
            }
        }

        public string GenerateWirelessLink(int intLocalRecordId, LinkType intLinkType, string lpStrHostAddr)
        {
            string strReturnString = string.Empty;

            // If any bit of LINKFLAG_WIRELESS_EMBED is set, the embedded form is chosen. Every
            // other flag value falls back to the direct link.
            if ((intLinkType & LinkType.LINKFLAG_WIRELESS_EMBED) > 0)
            {
                strReturnString = GenerateWirelessEmbeddedLink(intLocalRecordId, lpStrHostAddr);
            }
            else
            {
                strReturnString = GenerateWirelessDirectLink(intLocalRecordId, lpStrHostAddr);
            }

            return strReturnString;
        }

        private string GenerateWirelessDirectLink(int intRecordId, string lpStrHostAddr)
        {
            string strClassicLinkFormat = "http://{93618D1C-71E3-4119-8AF7-4F62B78DF099}:{92C528F7-4190-4d7c-B76D-5564655F02B4}/Player.htm?{A1778BA9-72A9-4a71-85BC-7F16F52BD470}";

            string strLink = strClassicLinkFormat.Replace("{93618D1C-71E3-4119-8AF7-4F62B78DF099}",
                                                          lpStrHostAddr).Replace("{92C528F7-4190-4d7c-B76D-5564655F02B4}",
                                                                               9053.ToString()).Replace(
                                                                                   "{A1778BA9-72A9-4a71-85BC-7F16F52BD470}",
                                                                                   intRecordId.ToString());
            return strLink;
        }

        private string GenerateWirelessEmbeddedLink(int intRecordId, string lpStrHostAddr)
        {
            // Uses the same placeholders as the direct link. The quoted src form it produces is
            // the shape the embedded-link regex captures.
            string strEmbeddedLinkFormat =
                "<script src=\"http://{93618D1C-71E3-4119-8AF7-4F62B78DF099}:{92C528F7-4190-4d7c-B76D-5564655F02B4}/e.js?{A1778BA9-72A9-4a71-85BC-7F16F52BD470}\"></script>";

            string strLink = strEmbeddedLinkFormat.Replace("{93618D1C-71E3-4119-8AF7-4F62B78DF099}",
                                                           lpStrHostAddr).Replace("{92C528F7-4190-4d7c-B76D-5564655F02B4}",
                                                                                9053.ToString()).Replace(
                                                                                    "{A1778BA9-72A9-4a71-85BC-7F16F52BD470}",
                                                                                    intRecordId.ToString());

            return strLink;
        }

        public string GenerateHomeLink(string recordGuidStr, CvHomeUser user, LinkType linkType)
        {
            // Returns an empty string here, whereas the wireless overload returns null when it has
            // no host.
            if (string.IsNullOrEmpty(recordGuidStr) || user == null)
            {
                return string.Empty;
            }

            string strReturnString = string.Empty; //URL

            if ((linkType & LinkType.LINKFLAG_ONLINE_EMBED) > 0)
            {
                strReturnString = GenerateHomeEmbeddedLink(recordGuidStr, user);
            }
            else
            {
                strReturnString = GenerateHomeDirectLink(recordGuidStr, user);
            }

            return strReturnString;
        }

        private string GenerateHomeDirectLink(string recordGuidStr, CvHomeUser user)
        {
            // A fresh web object is created for each call and disposed on exit. The proxy and user
            // name come from the user argument, not from the owned usr field.
            using (Net.CvHomeAdmin web = new Net.CvHomeAdmin())
            {
                web.Proxy = user.Proxy;
                string strUserName = user.UserName;
                DataLocations nOnlineLocation = defaultOnlineLocation;

                return web.GetVideoLinkForLibraryInThread(recordGuidStr, strUserName, nOnlineLocation);
            }
        }

        private string GenerateHomeEmbeddedLink(string recordGuidStr, CvHomeUser user)
        {
            using (Net.CvHomeAdmin web = new Net.CvHomeAdmin())
            {
                web.Proxy = user.Proxy;
                string strUserName = user.UserName;
                DataLocations nOnlineLocation = defaultOnlineLocation;

                return web.GetEmbeddedVideoLinkForLibraryInThread(recordGuidStr, strUserName, nOnlineLocation);
            }
        }
    }
}
