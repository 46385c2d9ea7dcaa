/*
 * Keeps one cached token response and fills it from an authorization service client by user name
 * and password, by refresh token or by authorization code. Each Obtain method first sets the
 * current proxy settings as the process-wide default, then calls the client. It caches the reply
 * only when the reply carries an access token, and returns the reply either way, or null after
 * logging an exception. GetAccessToken reads the cached access token. The refresh path depends on
 * a response cached earlier by another Obtain call or by SaveAuthToken. Reads and writes of the
 * cache happen under a lock, while the network calls run outside it.
 */
using System;
using System.Net;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.Api.Client.Interfaces;
using ElvaRia.Library.Api.Client.Models.Authorization.Client;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Exchange.Client.Component
{
    public class AuthorizationTokenManager
    {
        #region member variables

        /// <summary>
        /// Created in the constructor and stays null if creation fails; each Obtain call then
        /// throws inside its try block, logs the error and returns null.
        /// </summary>
        private IAuthorizationClient _authorizationClient;
        /// <summary>
        /// The cached response shared by all token methods; null until a successful Obtain call or
        /// SaveAuthToken.
        /// </summary>
        private CvTokenResponse _accessTokenResponse;

        /// <summary>
        /// Guards each read and write of the cached response; assigned in the constructor.
        /// </summary>
        private static Object _lock;

        #endregion

        #region properties

        /// <summary>
        /// Gets or sets the user name.
        /// </summary>
        /// <value>The user name.</value>
        public string UserName { get; set; }

        /// <summary>
        /// Gets or sets the password.
        /// </summary>
        /// <value>The password.</value>
        public string Password { get; set; }

        /// <summary>
        /// Gets or sets the authorization code.
        /// </summary>
        /// <value>The authorization code.</value>
        public string AuthorizationCode { get; set; }

        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="AuthorizationTokenManager"/> class.
        /// </summary>
        public AuthorizationTokenManager()
        {
            try
            {
                // Created before the client, so the lock exists even when client creation throws.
                _lock = new Object();
                _authorizationClient = AuthorizationServiceClientFactory.CreateServiceClient(null);
            }
            catch (Exception ex)
            {
                // Failures are logged, not rethrown, so construction always completes.
                CvLog.RecordMessage(ex, "An error occurred while initializing the authorization service client.", "{DA9CA541-B334-45FC-B0BA-DB754A642BCE}");
            }
        }

        /// <summary>
        /// Gets the access token.
        /// </summary>
        /// <returns>
        /// The access token if found; otherwise, null.
        /// </returns>
        public string GetAccessToken()
        {
            lock (_lock)
            {
                // Returns null both when nothing is cached and when the cached access token is
                // empty.
                if (_accessTokenResponse != null && !String.IsNullOrEmpty(_accessTokenResponse.access_token))
                {
                    return _accessTokenResponse.access_token;
                }

                return null;
            }
        }

        /// <summary>
        /// Saves the authentication token.
        /// </summary>
        /// <param name="authToken">The authent token.</param>
        /// <returns>
        /// Returns a value indicating whether the token successfully saved.
        /// </returns>
        public bool SaveAuthToken(CvTokenResponse authToken)
        {
            // Stricter than the Obtain methods: both tokens must be non-empty, so a response saved
            // here can be used later by ObtainAuthorizationTokenByRefreshToken.
            if (authToken != null && 
                (!String.IsNullOrEmpty(authToken.access_token)) && (!String.IsNullOrEmpty(authToken.refresh_token)))
            {
                lock (_lock)
                {
                    _accessTokenResponse = authToken;
                }
                return true;
            }

            return false;
        }

        /// <summary>
        /// Obtains the authorization token by password.
        /// </summary>
        public CvTokenResponse ObtainAuthorizationTokenByPassword()
        {
            CvTokenResponse accessTokenResponse = null;
            try
            {
                // Assigns the proxy for every WebRequest in the process, not just this client;
                // when the lookup fails, null is assigned.
                WebRequest.DefaultWebProxy = ConnectivityHelper.GetProxySettings();
                accessTokenResponse = _authorizationClient.RequestAccessToken(UserName, Password);
                // A reply without an access token is still returned to the caller but not cached,
                // so the previously cached token stays in place.
                if ((accessTokenResponse != null) && (!String.IsNullOrEmpty(accessTokenResponse.access_token)))
                {
                    lock (_lock)
                    {
                        _accessTokenResponse = accessTokenResponse;
                    }
                }
            }
            catch (Exception ex)
            {
                CvLog.RecordMessage(ex, "An error occurred while obtaining the token from authorization server by user name and password.", "{96A43545-D0F0-4DD5-88EA-56401F7CE596}");
            }

            // Null when the request threw, or when the client returned null.
            return accessTokenResponse;
        }

        /// <summary>
        /// Obtains the authorization token by refresh token.
        /// </summary>
        public CvTokenResponse ObtainAuthorizationTokenByRefreshToken()
        {
            CvTokenResponse accessTokenResponse = null;
            try
            {
                // The refresh token is copied under the lock, and the lock is released before the
                // network call so GetAccessToken is not blocked during the request.
                string accRefreshToken = null;
                lock (_lock)
                {
                    if ((_accessTokenResponse != null) && !String.IsNullOrEmpty(_accessTokenResponse.refresh_token))
                    {
                        accRefreshToken = _accessTokenResponse.refresh_token;
                    }
                }

                // With no cached refresh token, no request is made and null is returned.
                if (!String.IsNullOrEmpty(accRefreshToken))
                {
                    WebRequest.DefaultWebProxy = ConnectivityHelper.GetProxySettings();
                    accessTokenResponse = _authorizationClient.RequestAccessTokenByRefreshToken(accRefreshToken);
                    if ((accessTokenResponse != null) && (!String.IsNullOrEmpty(accessTokenResponse.access_token)))
                    {
                        lock (_lock)
                        {
                            // Replaces the whole response; if the new reply has no refresh token,
                            // later refresh calls make no request until a new token is cached.
                            _accessTokenResponse = accessTokenResponse;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                CvLog.RecordMessage(ex, "An error occurred while obtaining the token from authorization server by refresh token.", "{0482494D-993E-463F-947C-4E29AD2203A1}");
            }

            return accessTokenResponse;
        }

        /// <summary>
        /// Obtains the authorization token by code.
        /// </summary>
        public CvTokenResponse ObtainAuthorizationTokenByCode()
        {
            CvTokenResponse accessTokenResponse = null;
            try
            {
                WebRequest.DefaultWebProxy = ConnectivityHelper.GetProxySettings();
                // AuthorizationCode is passed as currently set.
                accessTokenResponse = _authorizationClient.RequestAccessTokenByAuthorizationCode(AuthorizationCode);
                if ((accessTokenResponse != null) && (!String.IsNullOrEmpty(accessTokenResponse.access_token)))
                {
                    lock (_lock)
                    {
                        _accessTokenResponse = accessTokenResponse;
                    }
                }
            }
            catch (Exception ex)
            {
                CvLog.RecordMessage(ex, "An error occurred while obtaining the token from authorization server by authorization code.", "{BB623F6E-06E4-4F47-9EE3-C95125D7927E}");
            }

            return accessTokenResponse;
        }
    }
}
