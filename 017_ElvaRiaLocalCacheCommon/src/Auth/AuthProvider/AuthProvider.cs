using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Common.Events;
using ElvaRia.LocalCache.Common.Events.Auth;
using ElvaRia.LocalCache.Common.Http;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;

namespace ElvaRia.LocalCache.Common.Auth.AuthProvider
{
    /// <summary>
    /// OAuth tokens of the cache, kept in the object store: the user's access token (refreshed
    /// through {AuthUrl}/connect/token with the client that obtained it) and a public
    /// client-credentials token kept in memory.
    /// </summary>
    public class AuthProvider : IAuthProvider
    {
        private const string AccessTokenKey = "auth.accesstoken";
        private const string RefreshTokenKey = "auth.refreshtoken";
        private static readonly TimeSpan ExpiryMargin = TimeSpan.FromSeconds(30);

        private readonly AuthProviderConfig _config;
        private readonly IObjectStore _objectStore;
        private readonly IWebClientFactory _webClientFactory;
        private readonly IEventService _eventService;
        private readonly ILogger<AuthProvider> _logger;
        private readonly SemaphoreSlim _lock = new SemaphoreSlim(1, 1);
        private AuthToken _publicToken;

        private class TokenResponse
        {
            [JsonProperty("access_token")] public string AccessToken { get; set; }
            [JsonProperty("refresh_token")] public string RefreshToken { get; set; }
            [JsonProperty("expires_in")] public int ExpiresIn { get; set; }
        }

        public AuthProvider(AuthProviderConfig config, IObjectStore objectStore, IWebClientFactory webClientFactory, IEventService eventService, ILogger<AuthProvider> logger)
        {
            _config = config;
            _objectStore = objectStore;
            _webClientFactory = webClientFactory;
            _eventService = eventService;
            _logger = logger;
        }

        public async Task<string> GetToken()
        {
            await _lock.WaitAsync().ConfigureAwait(false);
            try
            {
                var token = _objectStore.Get<AuthToken>(AccessTokenKey);
                if (token == null)
                    throw new NoLoginException("Not logged in");
                if (token.ExpireTime > DateTime.UtcNow + ExpiryMargin)
                    return token.Token;

                var refreshToken = _objectStore.Get<RefreshToken>(RefreshTokenKey);
                if (refreshToken == null)
                    throw new NoLoginException("Access token expired and no refresh token is stored");
                try
                {
                    _logger.LogDebug("Refreshing access token");
                    return await RequestUserTokens(refreshToken.ClientId, GetSecret(refreshToken.ClientId), "refresh_token",
                        new Dictionary<string, string> { ["refresh_token"] = refreshToken.Token }).ConfigureAwait(false);
                }
                catch (Exception e)
                {
                    throw new RefreshTokenException(e);
                }
            }
            finally
            {
                _lock.Release();
            }
        }

        /// <summary>
        /// The access token's lifetime is not given, so it counts as expired and is refreshed on
        /// first use.
        /// </summary>
        public Task SetTokens(string accessToken, string refreshToken)
        {
            StoreTokens(_config.ClientId, accessToken, refreshToken, DateTime.UtcNow);
            _eventService.FireAndForget(new AuthenticationSuccessEvent());
            return Task.CompletedTask;
        }

        public async Task CompleteAuthorization(string code)
        {
            await RequestUserTokensAsLogin(_config.ClientId, _config.ClientSecret, "authorization_code", new Dictionary<string, string>
            {
                ["code"] = code,
                ["redirect_uri"] = _config.RedirectUrl
            }).ConfigureAwait(false);
        }

        public async Task CompleteRefreshAuthorization(string clientId, string refreshToken)
        {
            var key = _config.RefreshAuthClientKeys?.FirstOrDefault(k => k.ClientId == clientId);
            if (key == null)
                throw new NoLoginException($"Client {clientId} may not refresh tokens");
            await RequestUserTokensAsLogin(key.ClientId, key.Secret, "refresh_token", new Dictionary<string, string>
            {
                ["refresh_token"] = refreshToken
            }).ConfigureAwait(false);
        }

        public async Task<string> GetPublicToken()
        {
            await _lock.WaitAsync().ConfigureAwait(false);
            try
            {
                if (_publicToken != null && _publicToken.ExpireTime > DateTime.UtcNow + ExpiryMargin)
                    return _publicToken.Token;
                TokenResponse response;
                try
                {
                    response = await RequestTokens(_config.ClientId, _config.ClientSecret, "client_credentials", new Dictionary<string, string>()).ConfigureAwait(false);
                }
                catch (Exception e)
                {
                    throw new NoLoginException("Failed to get public token", e);
                }
                _publicToken = new AuthToken { Token = response.AccessToken, ClientId = _config.ClientId, ExpireTime = DateTime.UtcNow.AddSeconds(response.ExpiresIn) };
                return _publicToken.Token;
            }
            finally
            {
                _lock.Release();
            }
        }

        private async Task RequestUserTokensAsLogin(string clientId, string clientSecret, string grantType, Dictionary<string, string> parameters)
        {
            await _lock.WaitAsync().ConfigureAwait(false);
            try
            {
                await RequestUserTokens(clientId, clientSecret, grantType, parameters).ConfigureAwait(false);
            }
            catch (Exception e)
            {
                throw new NoLoginException("Failed to complete authorization", e);
            }
            finally
            {
                _lock.Release();
            }
            _eventService.FireAndForget(new AuthenticationSuccessEvent());
        }

        private async Task<string> RequestUserTokens(string clientId, string clientSecret, string grantType, Dictionary<string, string> parameters)
        {
            var response = await RequestTokens(clientId, clientSecret, grantType, parameters).ConfigureAwait(false);
            if (string.IsNullOrWhiteSpace(response.RefreshToken))
                throw new InvalidOperationException("The auth server returned no refresh token");
            StoreTokens(clientId, response.AccessToken, response.RefreshToken, DateTime.UtcNow.AddSeconds(response.ExpiresIn));
            return response.AccessToken;
        }

        private async Task<TokenResponse> RequestTokens(string clientId, string clientSecret, string grantType, Dictionary<string, string> parameters)
        {
            parameters["grant_type"] = grantType;
            parameters["client_id"] = clientId;
            parameters["client_secret"] = clientSecret;
            var request = new WebClientRequest { Resource = "connect/token", Method = HttpMethod.Post };
            request.AddBody(new FormUrlEncodedContent(parameters));
            using (var client = _webClientFactory.GetClient(_config.AuthUrl))
            {
                var response = await client.ExecuteAsync<TokenResponse>(request).ConfigureAwait(false);
                if (string.IsNullOrWhiteSpace(response.Data?.AccessToken))
                    throw new InvalidOperationException($"Token request ({grantType}) failed: {(int)response.StatusCode} {response.Content}");
                return response.Data;
            }
        }

        private void StoreTokens(string clientId, string accessToken, string refreshToken, DateTime expireTime)
        {
            _objectStore.Set(RefreshTokenKey, new RefreshToken(clientId, refreshToken));
            _objectStore.Set(AccessTokenKey, new AuthToken { Token = accessToken, ClientId = clientId, ExpireTime = expireTime });
        }

        private string GetSecret(string clientId)
        {
            return _config.RefreshAuthClientKeys?.FirstOrDefault(k => k.ClientId == clientId)?.Secret
                   ?? (clientId == _config.ClientId ? _config.ClientSecret : null);
        }
    }
}
