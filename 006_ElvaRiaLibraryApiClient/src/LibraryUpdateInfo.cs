/*
 * Carries the answer to an update check, with wire names fixed by DataMember, plus string
 * constants for country and product codes.
 */
using System;
using System.Runtime.Serialization;

namespace ElvaRia.Library.Api.Client
{

    [DataContract]
    public class LibraryUpdateInfo
    {
        [DataMember(Name = "IsUpdateAvailable")]
        public bool UpdateAvailable { get; set; }

        [DataMember(Name = "LatestVersion")]
        public string LatestVersionString { get; set; }

        [DataMember(Name = "DownloadPageUrl")]
        public string DownloadPageUrl { get; set; }

        /// <summary>
        /// Builds a new Uri on each read, so a null or malformed DownloadPageUrl makes this getter
        /// throw.
        /// </summary>
        public Uri DownloadPageUri { get {
          return new Uri(DownloadPageUrl);
        } }

        /// <summary>
        /// Parses on each read, so "2.1.0" gives Major 2, Minor 1, Build 0; a null or badly formed
        /// string throws.
        /// </summary>
        public Version LatestVersion { get {
          return new Version(LatestVersionString);
        } }
    }

    public class LibraryUpdateInfoCountries
    {
        public const string Australia = "AUS";
        public const string NewZealand = "NZL";
        public const string Britain = "GBR";
    }

    public class LibraryUpdateInfoProducts
    {

        public const string LibraryServer = "CVLS";

        public const string LibraryManager = "CVLM";

        public const string Player = "CVPLAYER";

    }
}
