using System;
using ConfigStore = global::ElvaRia.Components.Configuration.ConfigStore;

namespace ElvaRia.Components.ProfileManager
{
    /// <summary>
    /// Profile settings of this installation, kept in the configuration store's "ProfileManager"
    /// section.
    /// </summary>
    public static class Configuration
    {
        /// <summary>
        /// The server's default conversion profile, stored by name or number; MP4 when none or an
        /// unknown one is stored.
        /// </summary>
        public static Profiles ServerProfile
        {
            get
            {
                string stored = ConfigStore.GetString("ProfileManager", "ServerProfile");
                Profiles profile;
                if (Enum.TryParse(stored, true, out profile) && Enum.IsDefined(typeof(Profiles), profile))
                    return profile;
                return Profiles.MP4;
            }
        }
    }
}
