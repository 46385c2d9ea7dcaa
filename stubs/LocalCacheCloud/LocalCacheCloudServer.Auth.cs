// The OAuth server part of the LocalCache cloud stand-in (017's AuthProvider): GET /connect/authorize
// issues a code and redirects to redirect_uri; POST /connect/token answers the authorization_code,
// refresh_token and client_credentials grants. A code or refresh token that this stand-in did not
// issue (or that was already used) gets 400 invalid_grant; refresh tokens are rotated on use.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Net;

namespace ElvaRia.Stubs.LocalCacheCloud
{
    public partial class LocalCacheCloudServer
    {
        private readonly ConcurrentDictionary<string, string> _codes = new ConcurrentDictionary<string, string>();
        private readonly ConcurrentDictionary<string, string> _refreshTokens = new ConcurrentDictionary<string, string>();
        private readonly ConcurrentDictionary<string, DateTime> _accessTokens = new ConcurrentDictionary<string, DateTime>();

        /// <summary>Registered clients (id → secret); when empty, any client with a secret is accepted.</summary>
        public ConcurrentDictionary<string, string> Clients { get; } = new ConcurrentDictionary<string, string>();

        /// <summary>expires_in of the access tokens issued.</summary>
        public int AccessTokenLifetimeSeconds { get; set; } = 3600;

        /// <summary>Successful answers of /connect/token, by grant type.</summary>
        public ConcurrentDictionary<string, int> Grants { get; } = new ConcurrentDictionary<string, int>();

        /// <summary>Issues an authorization code for the client, as /connect/authorize does.</summary>
        public string IssueCode(string clientId) => Issue(_codes, clientId);

        /// <summary>Issues a refresh token for the client (as another app of that client would have got one).</summary>
        public string IssueRefreshToken(string clientId) => Issue(_refreshTokens, clientId);

        /// <summary>True for an access token issued here that has not expired.</summary>
        public bool IsAccessTokenValid(string token) => token != null && _accessTokens.TryGetValue(token, out var expires) && expires > DateTime.UtcNow;

        partial void MapAuth()
        {
            Map("GET", "/connect/authorize", context =>
            {
                var query = context.Request.QueryString;
                var clientId = query["client_id"];
                var redirectUri = query["redirect_uri"];
                if (string.IsNullOrEmpty(clientId) || string.IsNullOrEmpty(redirectUri) || (Clients.Count > 0 && !Clients.ContainsKey(clientId)))
                {
                    ReplyJson(context, 400, new { error = "invalid_request" });
                    return;
                }
                var location = redirectUri + (redirectUri.Contains("?") ? "&" : "?") + "code=" + Uri.EscapeDataString(IssueCode(clientId));
                if (!string.IsNullOrEmpty(query["state"]))
                    location += "&state=" + Uri.EscapeDataString(query["state"]);
                context.Response.Redirect(location);
                context.Response.Close();
            });

            Map("POST", "/connect/token", context =>
            {
                var form = ReadForm(context);
                form.TryGetValue("client_id", out var clientId);
                form.TryGetValue("client_secret", out var secret);
                form.TryGetValue("grant_type", out var grantType);
                if (string.IsNullOrEmpty(clientId) || string.IsNullOrEmpty(secret) || (Clients.Count > 0 && (!Clients.TryGetValue(clientId, out var known) || known != secret)))
                {
                    ReplyJson(context, 401, new { error = "invalid_client" });
                    return;
                }

                string owner;
                switch (grantType)
                {
                    case "authorization_code":
                        if (!form.TryGetValue("code", out var code) || code == null || !_codes.TryRemove(code, out owner) || owner != clientId)
                        {
                            ReplyJson(context, 400, new { error = "invalid_grant" });
                            return;
                        }
                        ReplyTokens(context, clientId, grantType, true);
                        return;
                    case "refresh_token":
                        if (!form.TryGetValue("refresh_token", out var refresh) || refresh == null || !_refreshTokens.TryRemove(refresh, out owner) || owner != clientId)
                        {
                            ReplyJson(context, 400, new { error = "invalid_grant" });
                            return;
                        }
                        ReplyTokens(context, clientId, grantType, true);
                        return;
                    case "client_credentials":
                        ReplyTokens(context, clientId, grantType, false);
                        return;
                    default:
                        ReplyJson(context, 400, new { error = "unsupported_grant_type" });
                        return;
                }
            });
        }

        private void ReplyTokens(HttpListenerContext context, string clientId, string grantType, bool withRefreshToken)
        {
            var accessToken = "at-" + Guid.NewGuid().ToString("N");
            _accessTokens[accessToken] = DateTime.UtcNow.AddSeconds(AccessTokenLifetimeSeconds);
            Grants.AddOrUpdate(grantType, 1, (_, n) => n + 1);
            var body = new Dictionary<string, object>
            {
                ["access_token"] = accessToken,
                ["token_type"] = "Bearer",
                ["expires_in"] = AccessTokenLifetimeSeconds
            };
            if (withRefreshToken)
                body["refresh_token"] = IssueRefreshToken(clientId);
            ReplyJson(context, 200, body);
        }

        private static string Issue(ConcurrentDictionary<string, string> issued, string clientId)
        {
            var value = Guid.NewGuid().ToString("N");
            issued[value] = clientId;
            return value;
        }
    }
}
