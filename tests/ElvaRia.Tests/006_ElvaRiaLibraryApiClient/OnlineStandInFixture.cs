using System.Collections.Generic;
using ElvaRia.Library.Api.Client.Properties;
using ElvaRia.Stubs.Online;
using Xunit;

namespace ElvaRia.Tests.LibraryApiClient
{
    /// <summary>
    /// Every test that talks to the ElvaRia online stand-in runs in this collection, one at a time:
    /// 006's factories read their endpoints once per process, so all of them share one stand-in.
    /// </summary>
    [CollectionDefinition(Name)]
    public class OnlineCollection
    {
        public const string Name = "ElvaRiaOnline";
    }

    public static class Online
    {
        /// <summary>
        /// Points 006's settings at the shared stand-in (before any factory reads them) and gives it
        /// fresh data with the product's placeholder clients registered.
        /// </summary>
        public static OnlineStandIn Start(OnlineData data = null)
        {
            var online = OnlineStandIn.Shared;
            foreach (var name in new[] { "ElvaRiaAuthorizationEndpoint", "ElvaRiaDomainApiEndpoint", "OnlineApiServiceHostUri",
                "OnlineCommonServiceHostUri", "OnlineServiceHostUri", "ThumbApiServiceHostUri", "WebplayerApiServiceHostUri", "HeartbeatApiEndpoint" })
                ElvaRia.Library.Api.Client.Properties.Settings.Default[name] = online.BaseUri;
            ElvaRia.Library.Api.Client.Properties.Settings.Default["UseStaging"] = false;
            data = data ?? new OnlineData();
            data.Clients["YOUR_CLIENT_ID"] = new OnlineClient { Secret = "YOUR_CLIENT_SECRET" };
            data.Clients["YOUR_HEARTBEAT_CLIENT_ID"] = new OnlineClient { Secret = "YOUR_HEARTBEAT_CLIENT_SECRET", AllowedScopes = "heartbeatapi.write" };
            online.Offline = false;
            online.Reset(data);
            return online;
        }
    }
}
