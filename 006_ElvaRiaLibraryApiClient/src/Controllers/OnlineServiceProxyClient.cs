/*
 * Requests single-sign-on URL details for a school from one GET endpoint and exposes that as
 * IOnlineService. The school id string is parsed as a Guid and sent uppercased in the query. The
 * deserialized body is returned whatever the status. Service lookups and disposal go through a
 * ServiceContainer chained to the parent provider.
 */
using System;
using System.ComponentModel.Design;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.Api.Client.Utilities;
using RestSharp;

namespace ElvaRia.Library.Api.Client.Controllers
{
   
    internal class OnlineServiceProxyClient : IDisposable, IServiceProvider, IOnlineService
    {
        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private bool disposed = false;
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                }
                disposed = true;
            }
        }
        #endregion

        #region IServiceProvider Members
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }
        #endregion

        #region IOnlineService Members

        SsoUrlDetails IOnlineService.GetSchoolSso(string schoolId)
        {
            // Parsing happens before any request. A null string throws ArgumentNullException, and
            // a string not in a recognised Guid format throws FormatException.
            Guid sId = new Guid(schoolId);
            return GetSchoolSsoRest(sId);
        }
        #endregion

        #region Constructor

        public OnlineServiceProxyClient(IServiceProvider parentProvider, string endpoint)
        {
            services = new ServiceContainer(parentProvider);
            _client = new RestClient(endpoint);
            _client.UserAgent = ApiUtilities.GetUserAgent();
        }


        ~OnlineServiceProxyClient()
        {
            Dispose(false);
        }        
        #endregion

        #region Get Sso

        private SsoUrlDetails GetSchoolSsoRest(Guid schoolId)
        {
            var request = new RestRequest(Method.GET) { Resource = "schoolssourl?schoolId={schoolId}" };

            // Guid.ToString gives hyphenated lowercase hex, and ToUpper sends the same value in
            // uppercase.
            request.AddUrlSegment("schoolId", schoolId.ToString().ToUpper());

            var response = _client.Execute<SsoUrlDetails>(request);

            // Data is null when the body could not be deserialized, and it is returned without
            // checking the status.
            return response.Data;
        }
        #endregion

        #region Fields

        private ServiceContainer services;

        private RestClient _client;
        #endregion
    }
}
