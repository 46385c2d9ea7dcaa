/*
 * Plain token holders: AuthToken pairs an access token with its expiry and client id, and
 * RefreshToken pairs a refresh token with its client id.
 */
using System;

namespace ElvaRia.LocalCache.Common.Auth
{
    class AuthToken
    {
        public string Token { get; set; }
        public DateTime ExpireTime { get; set; }
        public string ClientId { get; set; }
    }
    class RefreshToken
    {
        public RefreshToken()
        {
        }
        /// <summary>
        /// Rejects null, empty or whitespace values, checking token before clientId; the
        /// parameterless constructor skips this check and leaves both properties null.
        /// </summary>
        public RefreshToken(string clientId, string token)
        {
            if (String.IsNullOrWhiteSpace(token))
                throw new ArgumentNullException(nameof(token));
            if (String.IsNullOrWhiteSpace(clientId))
                throw new ArgumentNullException(nameof(clientId));
            Token = token;
            ClientId = clientId;
        }
        public string Token { get; set; }
        public string ClientId { get; set; }
    }
}
