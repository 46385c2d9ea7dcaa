using System.Collections.Generic;

namespace ElvaRia.LocalCache.Common.Auth.AuthProvider
{
    public class AuthProviderConfig
    {
        /// <summary>
        /// Base URL of the auth server; tokens come from {AuthUrl}/connect/token.
        /// </summary>
        public string AuthUrl { get; set; }
        public string ClientId { get; set; }
        public string ClientSecret { get; set; }
        public string RedirectUrl { get; set; }
        public List<AuthClientKey> RefreshAuthClientKeys { get; set; } = new List<AuthClientKey>();
    }
}
