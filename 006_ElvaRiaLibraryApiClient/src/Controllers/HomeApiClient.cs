/*
 * Uploads a subtitle's metadata and file bytes to the remote service in one POST request through
 * the base client's RestClient, and reports success only from the HTTP status code.
 */
using System;
using System.Net;
using ElvaRia.Library.Api.Client.Controllers.Primitives;
using ElvaRia.Library.Api.Client.Interfaces;
using ElvaRia.Library.Api.Client.Models.HomeApi;
using ElvaRia.Library.Api.Client.Utilities;
using Newtonsoft.Json;
using RestSharp;

namespace ElvaRia.Library.Api.Client.Controllers
{
    public class HomeApiClient : BaseApiClient, IHomeApiClient
    {
        private const string DataName = "data";
        private const string FileName = "file";
        private const string AccessToken = "YOUR_ACCESS_TOKEN";

        public HomeApiClient(IServiceProvider parentProvider, string endpoint)
            : base(parentProvider, endpoint)
        {
            // Set once here, so later requests through this instance's RestClient carry this user
            // agent.
            RestClient.UserAgent = ApiUtilities.GetUserAgent();
        }

        public bool UploadSubtitle(HomeSubtitle subtitle, byte[] fileData)
        {
            var request = new RestRequest("v1/subtitles", Method.POST);
            request.AddHeader("x-api-auth-token", AccessToken);
            // The subtitle goes as JSON under the name held in DataName, alongside the raw file
            // bytes added next.
            request.AddParameter(DataName, JsonConvert.SerializeObject(subtitle), "application/json", ParameterType.RequestBody);
            request.AddFileBytes(FileName, fileData, FileName, "plain/text");
            request.RequestFormat = DataFormat.Json;

            var result = RestClient.Execute(request);

            // Only 200 or 302 count as success; any other status gives false.
            return result.StatusCode == HttpStatusCode.OK || result.StatusCode == HttpStatusCode.Found;
        }
        ~HomeApiClient()
        {
            Dispose(true);
        }
    }
}
