using System.ComponentModel;
using System.Globalization;
using System.Threading;

namespace ElvaRia
{
    public partial class Resources
    {
        private static System.Resources.ResourceManager _resourceManager;
        private static object _internalSyncObject;
        private static CultureInfo _resourceCulture;

        public static object InternalSyncObject
        {
            get
            {
                if (_internalSyncObject == null)
                {
                    Interlocked.CompareExchange(ref _internalSyncObject, new object(), null);
                }
                return _internalSyncObject;
            }
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        public static System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (_resourceManager == null)
                {
                    lock (InternalSyncObject)
                    {
                        if (_resourceManager == null)
                        {
                            Interlocked.Exchange(ref _resourceManager, new System.Resources.ResourceManager("ElvaRia.Resources", typeof(Resources).Assembly));
                        }
                    }
                }
                return _resourceManager;
            }
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        public static CultureInfo Culture
        {
            get { return _resourceCulture; }
            set { _resourceCulture = value; }
        }

        public static string AudienceLevels
        {
            get { return ResourceManager.GetString(ResourceNames.AudienceLevels, _resourceCulture); }
        }

        public static string CopyrightNotice
        {
            get { return ResourceManager.GetString(ResourceNames.CopyrightNotice, _resourceCulture); }
        }

        public static string CountryCode
        {
            get { return ResourceManager.GetString(ResourceNames.CountryCode, _resourceCulture); }
        }

        public static string EnableStaffAccessString
        {
            get { return ResourceManager.GetString(ResourceNames.EnableStaffAccessString, _resourceCulture); }
        }

        public static string ExchangeLandingPage
        {
            get { return ResourceManager.GetString(ResourceNames.ExchangeLandingPage, _resourceCulture); }
        }

        public static string HelpAboutLibraryServer
        {
            get { return ResourceManager.GetString(ResourceNames.HelpAboutLibraryServer, _resourceCulture); }
        }

        public static string HelpRenewLicence
        {
            get { return ResourceManager.GetString(ResourceNames.HelpRenewLicence, _resourceCulture); }
        }

        public static string HelpSupport
        {
            get { return ResourceManager.GetString(ResourceNames.HelpSupport, _resourceCulture); }
        }

        public static string LinkStart
        {
            get { return ResourceManager.GetString(ResourceNames.LinkStart, _resourceCulture); }
        }

        public static string LocalWebSite
        {
            get { return ResourceManager.GetString(ResourceNames.LocalWebSite, _resourceCulture); }
        }

        public static string Ratings
        {
            get { return ResourceManager.GetString(ResourceNames.Ratings, _resourceCulture); }
        }

        public static string OnlineUrl
        {
            get { return ResourceManager.GetString(ResourceNames.OnlineUrl, _resourceCulture); }
        }

        public static string CopyrightNoticeFormat(object arg0)
        {
            return string.Format(_resourceCulture, CopyrightNotice, arg0);
        }

        public class ResourceNames
        {
            public const string AudienceLevels = "AudienceLevels";
            public const string CopyrightNotice = "CopyrightNotice";
            public const string CountryCode = "CountryCode";
            public const string EnableStaffAccessString = "EnableStaffAccessString";
            public const string ExchangeLandingPage = "ExchangeLandingPage";
            public const string HelpAboutLibraryServer = "HelpAboutLibraryServer";
            public const string HelpRenewLicence = "HelpRenewLicence";
            public const string HelpSupport = "HelpSupport";
            public const string LinkStart = "LinkStart";
            public const string LocalWebSite = "LocalWebSite";
            public const string Ratings = "Ratings";
            public const string OnlineUrl = "OnlineUrl";
        }
    }
}
