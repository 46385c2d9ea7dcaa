namespace ElvaRia.LocalCache.Common.Auth.AuthProvider
{
    /// <summary>
    /// An OAuth client allowed to refresh tokens, with its secret.
    /// </summary>
    public class AuthClientKey
    {
        public AuthClientKey(string clientId, string secret)
        {
            ClientId = clientId;
            Secret = secret;
        }

        public string ClientId { get; }
        public string Secret { get; }
    }
}
