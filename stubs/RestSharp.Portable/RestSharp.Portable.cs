// Stand-in for the RestSharp.Portable package (namespace RestSharp.Portable), which is not served: only the
// request/response/client shapes that 015's BaseApiClient and LocalCacheApiClient call. A body is sent as JSON
// (Newtonsoft); the response of any status is handed back to the caller, which decides what counts as success.
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;

namespace RestSharp.Portable
{
    public enum Method
    {
        GET,
        POST
    }

    public interface IRestRequest
    {
        Method Method { get; set; }
        string Resource { get; set; }
        IList<KeyValuePair<string, string>> Headers { get; }
        object Body { get; }
        IRestRequest AddHeader(string name, object value);
        IRestRequest AddBody(object obj);
    }

    public interface IRestResponse
    {
        HttpStatusCode StatusCode { get; }
        string Content { get; }
    }

    public interface IRestClient : IDisposable
    {
        Task<IRestResponse> Execute(IRestRequest request);
    }

    public class RestRequest : IRestRequest
    {
        public Method Method { get; set; } = Method.GET;
        public string Resource { get; set; }
        public IList<KeyValuePair<string, string>> Headers { get; } = new List<KeyValuePair<string, string>>();
        public object Body { get; private set; }

        public IRestRequest AddHeader(string name, object value)
        {
            Headers.Add(new KeyValuePair<string, string>(name, value?.ToString()));
            return this;
        }

        public IRestRequest AddBody(object obj)
        {
            Body = obj;
            return this;
        }
    }

    public class RestResponse : IRestResponse
    {
        public HttpStatusCode StatusCode { get; set; }
        public string Content { get; set; }
    }
}
