using System.Globalization;

namespace ElvaRia.Components.Configuration
{
    /// <summary>
    /// Product-wide settings by section, read and written through the registry
    /// (HKLM\SOFTWARE\ElvaRia\Configuration\&lt;Section&gt;).
    /// </summary>
    public static class CConfig
    {
        public static class ElvaRia
        {
            const string Section = "ElvaRia";

            /// <summary>The UI culture name; the current culture's name until one is stored.</summary>
            public static string Culture
            {
                get
                {
                    string culture = ConfigStore.GetString(Section, "Culture");
                    return culture.Length == 0 ? CultureInfo.CurrentCulture.Name : culture;
                }
                set { ConfigStore.SetString(Section, "Culture", value); }
            }

            /// <summary>The activation key stored by the product's installer.</summary>
            public static string ActivationKey
            {
                get { return ConfigStore.GetString(Section, "ActivationKey"); }
                set { ConfigStore.SetString(Section, "ActivationKey", value); }
            }
        }

        public static class Library
        {
            const string Section = "Library";

            /// <summary>The video mixing renderer version of the preview player.</summary>
            public static int VMR
            {
                get { return ConfigStore.GetInt(Section, "VMR"); }
                set { ConfigStore.SetInt(Section, "VMR", value); }
            }

            /// <summary>1 turns Elecard hardware acceleration on.</summary>
            public static int ElecardHA
            {
                get { return ConfigStore.GetInt(Section, "ElecardHA"); }
                set { ConfigStore.SetInt(Section, "ElecardHA", value); }
            }

            public static bool EnableVideoEditAutoSegment
            {
                get { return ConfigStore.GetBool(Section, "EnableVideoEditAutoSegment"); }
                set { ConfigStore.SetBool(Section, "EnableVideoEditAutoSegment", value); }
            }

            public static bool EnableNewExchange
            {
                get { return ConfigStore.GetBool(Section, "EnableNewExchange"); }
                set { ConfigStore.SetBool(Section, "EnableNewExchange", value); }
            }
        }

        public static class DVR
        {
            const string Section = "DVR";

            public static int MaxTunersCount
            {
                get { return ConfigStore.GetInt(Section, "MaxTunersCount"); }
                set { ConfigStore.SetInt(Section, "MaxTunersCount", value); }
            }

            public static bool EnableHD
            {
                get { return ConfigStore.GetBool(Section, "EnableHD"); }
                set { ConfigStore.SetBool(Section, "EnableHD", value); }
            }

            /// <summary>Names of the disabled tuners, separated by ';'.</summary>
            public static string DisabledTuners
            {
                get { return ConfigStore.GetString(Section, "DisabledTuners"); }
                set { ConfigStore.SetString(Section, "DisabledTuners", value); }
            }

            public static int CountryCode
            {
                get { return ConfigStore.GetInt(Section, "CountryCode"); }
                set { ConfigStore.SetInt(Section, "CountryCode", value); }
            }
        }

        public static class Player
        {
            const string Section = "Player";

            /// <summary>The library server's host name or address that the player connects to.</summary>
            public static string ServerIP
            {
                get { return ConfigStore.GetString(Section, "ServerIP"); }
                set { ConfigStore.SetString(Section, "ServerIP", value); }
            }
        }
    }
}
