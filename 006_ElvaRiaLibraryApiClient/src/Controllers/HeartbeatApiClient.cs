using System;
using System.Net;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.Api.Client.Properties;
using ElvaRia.Library.Api.Client.Utilities;
using System.ComponentModel.Design;
using ElvaRia.Library.Api.Client.Interfaces;
using ElvaRia.Library.Api.Client.Models.Heartbeat_Service;
using RestSharp;
using ElvaRia.Library.Api.Client.Models.Authorization.Client;

namespace ElvaRia.Library.Api.Client.Controllers
{
    /// <summary>
    /// Sends fire-and-forget telemetry. Its bearer token comes from a client-credentials grant made
    /// on demand and is shared by every request of this instance.
    /// </summary>
    public class HeartbeatApiClient : IDisposable, IServiceProvider, IHeartbeatApiClient
    {
        private bool disposed = false;
        ServiceContainer services;

        // Api client
        private readonly RestClient _client;
        private readonly string API_VERSION = "v1";
         // for token creation
        private const string TOKEN_CLIENTID = "YOUR_HEARTBEAT_CLIENT_ID";
        private const string TOKEN_CLIENTSECRET = "YOUR_HEARTBEAT_CLIENT_SECRET";
        private const string SCOPE = "heartbeatapi.write";
        private const string HEADER_KEY_AUTHORIZATION = "Authorization";
        private const string HEADER_VALUE_BEARER = "Bearer {0}";

        // Import the server url from settings
        private static string TOKEN_SERVER_HOST = Settings.Default.ElvaRiaAuthorizationEndpoint;

        /// <summary>
        /// Starts empty, so the first send goes out with an empty bearer and relies on a 401 to
        /// fetch a token.
        /// </summary>
        private string _token = string.Empty;
        private object _lockCreateToken = new object();
        private const int MAX_RETRY_COUNT = 3;

        public HeartbeatApiClient(IServiceProvider parentProvider, string endpoint)
        {
            services = new ServiceContainer(parentProvider);

            _client = new RestClient(endpoint);
            _client.UserAgent = ApiUtilities.GetUserAgent();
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
            if (!this.disposed)
            {
                try { this.services.Dispose(); }
                catch { }

                this.disposed = true;
            }
        }

        /// <summary>
        /// Destroyer
        /// </summary>
        ~HeartbeatApiClient()
        {
            this.Dispose(false);
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        /// <summary>
        /// Send heartbeat to heartbeat server
        /// </summary>
        /// <param name="crmid"></param>
        public void SendHeartbeat(CustomerId crmid)
        {
            // ignore the return code.
            // we don't care about the result as may not be able to combine the activationcode jwt and crp token 
            // on pub6 authorization if the token is wrong.

            // we also don't need to return the result for it can be run Async.

            TaskFactory factory = new TaskFactory();
            // Runs on a thread-pool task and returns at once; exceptions and the final status
            // never reach the caller.
            factory.StartNew(() =>
            {
                // Retry if receiving HttpStatusCode.Unauthorized
                int count = 0;
                // A 401 triggers a token fetch and a resend. The loop stops on any other status or
                // when no token could be fetched.
                do
                {
                    try
                    {
                        var request = new RestRequest(API_VERSION + "/heartbeat", Method.POST);
                        request.AddHeader(HEADER_KEY_AUTHORIZATION, String.Format(HEADER_VALUE_BEARER, _token));
                        request.AddJsonBody(crmid);

                        var response = _client.Execute(request);

                        if (response.StatusCode == HttpStatusCode.Unauthorized)
                        {
                            this.CreateToken();
                            // A null or blank token means the token request failed, so stop rather
                            // than resend without a bearer.
                            if (!string.IsNullOrWhiteSpace(_token))
                            {
                                // count rises only on a 401 retry. With MAX_RETRY_COUNT 3, a
                                // server that keeps answering 401 gets three sends and three token
                                // requests.
                                count++;
                                continue;
                            }
                        }
                        break;
                    }
                    catch 
                    {
                        count++;
                    }
                } while (count < MAX_RETRY_COUNT);
            });
        }

        /// <summary>
        /// Send Diagnostics data to heartbeat server
        /// for consoleVersion, application (host), platform, sdk
        /// </summary>
        /// <param name="diagnosticsdata"></param>
        public void SendDiagnosticsData(DiagnosticsData diagnosticsdata)
        {
            // ignore the return code.
            // we don't care about the result as may not be able to combine the activationcode jwt and crp token 
            // on pub6 authorization if the token is wrong.

            // we also don't need to return the result for it can be run Async.
            TaskFactory factory = new TaskFactory();
            // Same retry scheme as SendHeartbeat, against the diagnostics route.
            factory.StartNew(() =>
            {
                // Retry if receiving HttpStatusCode.Unauthorized
                int count = 0;
                do
                {
                    try
                    {
                        var request = new RestRequest(API_VERSION + "/diagnostics", Method.POST);
                        request.AddHeader(HEADER_KEY_AUTHORIZATION, String.Format(HEADER_VALUE_BEARER, _token));
                        request.AddJsonBody(diagnosticsdata);

                        var response = _client.Execute(request);

                        if (response.StatusCode == HttpStatusCode.Unauthorized)
                        {
                            this.CreateToken();
                            if (!string.IsNullOrWhiteSpace(_token))
                            {
                                count++;
                                continue;
                            }
                        }
                        break;
                    }
                    catch 
                    {
                        count++;
                    }
                } while (count < MAX_RETRY_COUNT);
            });

        }

        /// <summary>
        /// Create token for auth
        /// </summary>
        private void CreateToken()
        {
            try
            {
                // The first thread to arrive fetches the token. Others block in Enter until it
                // finishes, then reuse the token it set.
                if (Monitor.TryEnter(_lockCreateToken))
                {
                    // Cleared first, so a failed fetch leaves null, which the senders read as the
                    // signal to stop retrying.
                    _token = null;

                    try
                    {
                        // A separate AuthorizationClient with the heartbeat credentials, pointed
                        // at the authorization server from settings.
                        var client = new AuthorizationClient(null, TOKEN_SERVER_HOST, TOKEN_CLIENTID, TOKEN_CLIENTSECRET);
                        CvTokenResponse clientTokenResponse = client.RequestHeartbeatToken(SCOPE);

                        _token = clientTokenResponse.access_token;
                    }
                    catch 
                    {
                        // retry later
                    }
                }
                else
                {
                    // another thread is creating the token, wait for it
                    Monitor.Enter(_lockCreateToken);
                }
            }
            catch
            {
                
                // we don't need to return the result for it can be run Async.
                return;
            }
            finally
            {
                // On either branch the lock is held by now, so this single Exit pairs with
                // TryEnter or with Enter.
                Monitor.Exit(_lockCreateToken);
            }
        }
    }

}
