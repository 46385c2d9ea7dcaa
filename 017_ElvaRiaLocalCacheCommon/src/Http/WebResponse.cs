/*
 * An HTTP status code and raw content, plus a typed variant that copies both from an untyped
 * response and has its Data set separately.
 */
using System.Net;

namespace ElvaRia.LocalCache.Common.Http
{
    public class WebResponse<T> : WebResponse
    {
        internal WebResponse(WebResponse response)
        {
            StatusCode = response.StatusCode;
            Content = response.Content;
        }

        public T Data { get; set; }
    }

    public class WebResponse
    {
        public HttpStatusCode StatusCode { get; set; }
        public string Content { get; set; }
    }
}
