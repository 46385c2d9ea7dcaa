// Stand-in for the data behind the ElvaRia online servers (accounts, catalogue, notifications,
// master videos, webplayer metadata, covers, SSO, admin links, update info). A test or README.md
// gives it; the stand-in computes every reply from it and from the request.
using System.Collections.Generic;
using Newtonsoft.Json.Linq;

namespace ElvaRia.Stubs.Online
{
    public class OnlineClient
    {
        public string Secret { get; set; }

        /// <summary>Scopes a client-credentials token may carry (space separated).</summary>
        public string AllowedScopes { get; set; }
    }

    public class OnlineData
    {
        /// <summary>OAuth clients (HTTP Basic credentials of connect/token) by client id.</summary>
        public Dictionary<string, OnlineClient> Clients { get; set; } = new Dictionary<string, OnlineClient>();

        /// <summary>User name to password.</summary>
        public Dictionary<string, string> Users { get; set; } = new Dictionary<string, string>();

        /// <summary>Single-use authorization codes, code to user name.</summary>
        public Dictionary<string, string> AuthorizationCodes { get; set; } = new Dictionary<string, string>();

        public int TokenLifetimeSeconds { get; set; } = 3600;

        /// <summary>Category tree (Id, Name, Children[]).</summary>
        public JArray Categories { get; set; } = new JArray();

        public JArray Ratings { get; set; } = new JArray();

        public JArray Series { get; set; } = new JArray();

        public JArray Channels { get; set; } = new JArray();

        /// <summary>Push-to notifications (Id, CustomerId, ProductName, DateCreated, ...).</summary>
        public JArray Notifications { get; set; } = new JArray();

        /// <summary>Master videos (Id, TrackingCode, LegacyExchangeId, CountryCode, Subtitles[], Resources[], ...).</summary>
        public JArray MasterVideos { get; set; } = new JArray();

        /// <summary>Webplayer video metadata (TrackingCode, Title, Chapters[] ...).</summary>
        public JArray Videos { get; set; } = new JArray();

        /// <summary>Tracking code to the cover image file path under the files folder.</summary>
        public Dictionary<string, string> CoverImages { get; set; } = new Dictionary<string, string>();

        /// <summary>School id (GUID) to its SSO URL.</summary>
        public Dictionary<string, string> SchoolSso { get; set; } = new Dictionary<string, string>();

        /// <summary>Admin online links (CustomerGuid, TrackingCode, Id, Title, PlayLink ...).</summary>
        public JArray OnlineLinks { get; set; } = new JArray();

        /// <summary>Folder served under /files/ (media, subtitles, resources, covers).</summary>
        public string FilesDirectory { get; set; }

        /// <summary>Accepted values of the fixed key headers, by header name.</summary>
        public Dictionary<string, string[]> ApiKeys { get; set; } = new Dictionary<string, string[]>
        {
            { "x-internal-api-auth-key", new[] { "YOUR_INTERNAL_API_AUTH_KEY" } },
            { "x-webplayer-auth-token", new[] { "YOUR_WEBPLAYER_AUTH_TOKEN" } },
            { "x-api-auth-token", new[] { "YOUR_API_AUTH_TOKEN", "YOUR_ACCESS_TOKEN" } }
        };

        // Library utility (WCF) data.
        public string ApiVersion { get; set; } = "1.0";

        /// <summary>Latest version per product code (CVLS, CVLM, CVPLAYER); "" is the default product.</summary>
        public Dictionary<string, string> LatestVersions { get; set; } = new Dictionary<string, string>();

        // What the stand-in received (besides the request log).
        public JArray Installs { get; set; } = new JArray();

        public JArray Heartbeats { get; set; } = new JArray();

        public JArray Diagnostics { get; set; } = new JArray();

        public JArray UploadedSubtitles { get; set; } = new JArray();

        /// <summary>Account portal tokens that the online service's Login handed out, token to user name.</summary>
        public Dictionary<string, string> PortalTokens { get; set; } = new Dictionary<string, string>();
    }
}
