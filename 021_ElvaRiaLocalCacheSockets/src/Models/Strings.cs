/*
 * Holds shared string constants: an executable name, a feed file name, a SignalR client method
 * name, command names and message delimiters. Because they are const, their values are copied into
 * each calling assembly at compile time. Any assembly that uses them must be rebuilt before a
 * changed value takes effect.
 */
namespace ElvaRia.LocalCache.Sockets.Models
{
    public static class Strings
    {
        public const string   UpdaterAppName = "ElvaRia.LocalCache.Updater.exe";
        public const string   XmlFeedFileName = "AppUpdateFeed.xml";
        public const string   SignalRClientInvocationMethodName = "Message";

        public static class Commands
        {
            /// <summary>
            /// DataContext and GetDownloadUrls use mixed case, unlike the other commands, so a
            /// case-sensitive comparison must match that casing exactly.
            /// </summary>
            public const string DataContext = "DataContext";
            public const string Auth = "auth";
            public const string Ping = "ping";
            public const string Stats = "stats";
            public const string Disconnect = "disconnect";
            public const string SetIp = "setip";
            public const string GetBuild = "getbuild";
            public const string DownloadProgress = "downloadprogress";
            public const string DownloadStatus = "downloadstatus";
            public const string InvalidateResult = "invalidateresult";
            public const string DeviceUpdateStatus = "deviceupdatestatus";

            public const string GetDownloadUrls = "GetDownloadUrls";
            public const string Verify = "verify";

            public const string AuthResult = "authresult";
            public const string Update = "update";
            public const string Pong = "pong";
            public const string SetIpResult = "setipresult";
            public const string GetBuildResult = "getbuildresult";
            public const string Configuration = "configuration";
            public const string DownloadToCache = "downloadtocache";
            public const string UpdateDownloadProgressResult = "updatedownloadprogressresult";
            public const string Invalidate = "invalidate";
            public const string DeviceUpdateStatusResult = "deviceupdatestatusresult";
        }

        public static class Message
        {
            /// <summary>
            /// This is two characters: a carriage return followed by a line feed.
            /// </summary>
            public const string LineBreak = "\r\n";
            /// <summary>
            /// This is a single U+0000 character.
            /// </summary>
            public const string NullCharacter = "\0";
        }
    }
}
