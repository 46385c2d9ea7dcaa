using ElvaRia.Library.Api.Client.Interfaces;
using ElvaRia.Library.Api.Client.Models.Authorization.Client;
using ElvaRia.Library.Api.Client.Properties;
using ElvaRia.Library.Api.Client.Utilities;
using RestSharp;
using RestSharp.Authenticators;
using System;
using System.ComponentModel.Design;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace ElvaRia.Library.Api.Client.Controllers
{
    /// <summary>
    /// Wraps the authorization server's token endpoint. Every request posts a form to
    /// "connect/token", and the client id and secret travel as HTTP Basic credentials rather than
    /// as form fields.
    /// </summary>
    public class AuthorizationClient : IDisposable, IServiceProvider, IAuthorizationClient
    {
        private bool disposed = false;
        ServiceContainer services;
        private readonly RestClient _client;

        /// <summary>
        /// Read once per instance, so changing the UseStaging setting affects only clients created
        /// afterwards.
        /// </summary>
        private readonly bool _useStaging = Settings.Default.UseStaging;
        private readonly string _clientId = "YOUR_CLIENT_ID";
        private readonly string _clientSecret = "YOUR_CLIENT_SECRET";
        const string CONTENT_TYPE = "application/x-www-form-urlencoded";
        const string SCOPE = "read write offline_access openid";
        const string REDIRECT_URL = "oob://localhost/elvaria.publisher6";
        const string RESPONSE_MODE = "form_post";

        public AuthorizationClient(IServiceProvider parentProvider, string endpoint)
        {
            // Field initializers have already run, so this replaces the production credentials. It
            // must stay ahead of the RestClient creation below, which captures them in the
            // authenticator.
            if (_useStaging)
            {
                _clientId = "YOUR_STAGING_CLIENT_ID";
                _clientSecret = "YOUR_STAGING_CLIENT_SECRET";
            }

            services = new ServiceContainer(parentProvider);
            
            _client = new RestClient(endpoint)
            {
                UserAgent = ApiUtilities.GetUserAgent(),
                Authenticator = new HttpBasicAuthenticator(_clientId, _clientSecret)
            };
        }

        /// <summary>
        /// Uses the caller's credentials and never consults the staging switch.
        /// </summary>
        public AuthorizationClient(IServiceProvider parentProvider, string endpoint, string clientId, string clientSecret)
        {
            services = new ServiceContainer(parentProvider);

            _client = new RestClient(endpoint)
            {
                UserAgent = ApiUtilities.GetUserAgent(),
                Authenticator = new HttpBasicAuthenticator(clientId, clientSecret)
            };
        }

        /// <summary>
        /// Dispose
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// dispose
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            // Makes repeated Dispose calls harmless. The disposing flag is not consulted, so the
            // finalizer path also disposes the container.
            if (!this.disposed)
            {
                // Exceptions from the container are swallowed so disposal never throws, including
                // on the finalizer thread.
                try { this.services.Dispose(); }
                catch { }

                this.disposed = true;
            }
        }

        /// <summary>
        /// Destroyer
        /// </summary>
        ~AuthorizationClient()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Explicit implementation: callers reach it only through an IServiceProvider reference.
        /// Lookups the container cannot answer fall through to the parent provider passed to the
        /// constructor.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        /// <summary>
        /// Request Oauth access token by user name and password.
        /// </summary>
        /// <param name="userName"></param>
        /// <param name="password"></param>
        /// <returns></returns>
        public CvTokenResponse RequestAccessToken(string userName, string password)
        {
            return RequestResourceOwnerTokenByPassword(userName, password);
        }
       
        /// <summary>
        /// Request Oauth access token by refresh token
        /// </summary>
        /// <param name="refreshToken"></param>
        /// <returns></returns>
        public CvTokenResponse RequestAccessTokenByRefreshToken(string refreshToken)
        {
            return RequestResourceOwnerTokenByRefreshToken(refreshToken);
        }

        /// <summary>
        /// Request Oauth access token by authorization code.
        /// Authorization codes are single-use only. 
        /// If the call fails because the authorization code has expired or has already been used, 
        /// the authorization code must be cleaned up and the authorization flow restarted from the beginning.
        /// </summary>
        /// <param name="authCode"></param>
        /// <returns></returns>
        public CvTokenResponse RequestAccessTokenByAuthorizationCode(string authCode)
        {
            return GetAuthorizationTokenByCode(authCode);
        }

        /// <summary>
        /// Return base authorization url.
        /// Authorization urls are case-sensitive.  The authorization redirect url and the base authorization url should match exactly.
        /// </summary>
        public static string BaseAuthUrl 
        {
            get { return Settings.Default.ElvaRiaAuthorizationEndpoint; }
        }

        /// <summary>
        /// Return base authorization redirect url. 
        /// </summary>
        public static string RedirectUrl
        {
            get { return REDIRECT_URL; }
        }

        /// <summary>
        /// Combine relevant variables and create the uri string.
        /// </summary>
        /// <returns></returns>
        public static Uri GetAuthRequestUri(string regionCode)
        {
            // Mirrors the id chosen in the constructor. The code obtained from this URI is
            // redeemed with the instance's Basic credentials, so both must select the same client.
            var clientId = Settings.Default.UseStaging ? "YOUR_STAGING_CLIENT_ID" : "YOUR_CLIENT_ID";
            var builder = new UriBuilder(Settings.Default.ElvaRiaAuthorizationEndpoint);
            // Assigning Path replaces any path on the configured endpoint, so the result is always
            // scheme, host and port followed by "/connect/authorize".
            builder.Path = "connect/authorize";
            // Parts are joined as plain text, so regionCode must already be URL-safe; a region
            // "eu" gives "&acr_values=tenant:eu". Spaces in SCOPE are escaped to %20 when the Uri
            // is built.
            builder.Query = "client_id=" + clientId + "&redirect_uri=" + REDIRECT_URL + "&response_type=code"
                            + "&response_mode="+ RESPONSE_MODE + "&acr_values=tenant:" + regionCode + "&scope=" + SCOPE;

            return builder.Uri;
        }

        #region Private methods

        /// <summary>
        /// Fetch the token that's needed for logging in to heartbeat api.
        /// </summary>
        /// <param name="scope"></param>
        /// <returns></returns>
        public CvTokenResponse RequestHeartbeatToken(string scope)
        {
            // Client-credentials grant with no user involved; only this instance's Basic
            // credentials identify the caller. HeartbeatApiClient creates an instance with its own
            // id and secret for this.
            var request = new RestRequest("connect/token", Method.POST);
            request.AddHeader("Content-Type", CONTENT_TYPE);
            request.AddParameter("grant_type", "client_credentials");
            request.AddParameter("scope", scope);

            var response = _client.Execute<CvTokenResponse>(request);

            // No error object is built here, unlike the other token calls. Whatever RestSharp
            // deserialized is returned, possibly null.
            return response.Data;
        }

        /// <summary>
        /// Fetching the token.  This token is used in most api calls.
        /// The call requires the user name and password.
        /// The result also contains a refresh token. If the acess token expires, the refresh token can be used
        /// to call the API to issue another token.  
        /// </summary>
        /// <param name="userName"></param>
        /// <param name="password"></param>
        /// <returns></returns>
        private CvTokenResponse RequestResourceOwnerTokenByPassword(string userName, string password)
        {
            // Resource-owner password grant: the user's credentials go in the form body, the
            // client's in the Basic header.
            var request = new RestRequest("connect/token", Method.POST);
            request.AddHeader("Content-Type", CONTENT_TYPE);
            request.AddParameter("grant_type", "password");
            request.AddParameter("username", userName);
            request.AddParameter("password", password);
            request.AddParameter("scope", SCOPE);

            IRestResponse<CvTokenResponse> response = _client.Execute<CvTokenResponse>(request);
            
            // Any deserialized body counts as success, which may include an error body from the
            // server. Callers should check error as well as access_token.
            if (response.Data != null)
            {
                return response.Data;
            }

            string errorMsg = null;

            // StatusCode is 0 only when no HTTP response arrived. Then the transport's
            // ErrorMessage is used, or the raw Content if there is any. With a real status, the
            // status description wins over the body.
            if (response.StatusCode != 0)
            {
                errorMsg = response.StatusDescription;
            }
            else if (string.IsNullOrEmpty(response.Content))
            {
                errorMsg = response.ErrorMessage;
            }
            else
            {
                errorMsg = response.Content;
            }

            // Failure is reported in-band: the caller gets an object with error set and no tokens
            // instead of an exception.
            var result = new CvTokenResponse
            {
                error = errorMsg
            };

            return result;

        }

        /// <summary>
        /// Use refresh token to fetch the token 
        /// </summary>
        /// <param name="refreshToken"></param>
        /// <returns></returns>
        private CvTokenResponse RequestResourceOwnerTokenByRefreshToken(string refreshToken)
        {
            // Same request shape and failure mapping as the password grant, with the refresh token
            // in place of the user's credentials.
            var request = new RestRequest("connect/token", Method.POST);
            request.AddHeader("Content-Type", CONTENT_TYPE);
            request.AddParameter("grant_type", "refresh_token");
            request.AddParameter("refresh_token", refreshToken);
            request.AddParameter("scope", SCOPE);

            IRestResponse<CvTokenResponse> response = _client.Execute<CvTokenResponse>(request);
            
            if (response.Data != null)
            {
                return response.Data;
            }

            string errorMsg = null;

            if (response.StatusCode != 0)
            {
                errorMsg = response.StatusDescription;
            }
            else if (string.IsNullOrEmpty(response.Content))
            {
                errorMsg = response.ErrorMessage;
            }
            else
            {
                errorMsg = response.Content;
            }

            var result = new CvTokenResponse
            {
                error = errorMsg
            };

            return result;

        }

        /// <summary>
        /// Use authorization code to get authorization token.
        /// </summary>
        /// <param name="authCode"></param>
        /// <returns></returns>
        private CvTokenResponse GetAuthorizationTokenByCode(string authCode)
        {
            var request = new RestRequest("connect/token", Method.POST);
            request.AddHeader("Content-Type", CONTENT_TYPE);
            // No scope is sent; under OAuth the granted scopes are those requested by
            // GetAuthRequestUri.
            request.AddParameter("grant_type", "authorization_code");
            request.AddParameter("code", authCode);
            // Must equal the redirect_uri in the authorization request exactly; both use
            // REDIRECT_URL.
            request.AddParameter("redirect_uri", REDIRECT_URL);
            
            IRestResponse<CvTokenResponse> response = _client.Execute<CvTokenResponse>(request);

            // returned ok
            if (response.Data != null)
            {
                return response.Data;
            }

            string errorMsg = null;
            if (response.StatusCode != 0)
            {
                errorMsg = response.StatusDescription;
            }
            else if (string.IsNullOrEmpty(response.Content))
            {
                errorMsg = response.ErrorMessage;
            }
            else
            {
                errorMsg = response.Content;
            }

            var result = new CvTokenResponse
            {
                error = errorMsg
            };

            return result;
        }

        #endregion
    }

}
