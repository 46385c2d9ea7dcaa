namespace ElvaRia.LocalCache.Common.Config.Internal
{
    /// <summary>
    /// Cloud endpoints and OAuth client of one environment; the sections are built with the
    /// object, so they can be filled with nested object initializers.
    /// </summary>
    public class InternalConfiguration
    {
        public UrlsConfiguration Urls { get; } = new UrlsConfiguration();
        public OAuthConfiguration OAuth { get; } = new OAuthConfiguration();
        public NettyConfiguration Netty { get; } = new NettyConfiguration();

        public class UrlsConfiguration
        {
            public string LocalCacheApi { get; set; }
            public string Auth { get; set; }
            public string SignalR { get; set; }
        }

        public class OAuthConfiguration
        {
            public string ClientId { get; set; }
            public string ClientSecret { get; set; }
            public string RedirectUrl { get; set; }
            public string ClientIdOnline { get; set; }
            public string ClientSecretOnline { get; set; }
        }

        public class NettyConfiguration
        {
            public string Host { get; set; }
            public int Port { get; set; }
        }
    }
}
