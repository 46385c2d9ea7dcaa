/*
 * Settings for building a WebClient: default request headers and a web proxy.
 */
using System.Net;
using System.Net.Http.Headers;

namespace ElvaRia.LocalCache.Common.Http
{
    public sealed class WebClientConfig
    {
        public HttpRequestHeaders DefaultHeaders { get; set; }
        public IWebProxy Proxy { get; set; }
    }
}
