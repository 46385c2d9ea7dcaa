using System;
using System.Collections.Generic;
using System.IO;
using System.Net;

namespace ElvaRia.Upload.Components.Net
{
    /// <summary>
    /// Builds the HTTP requests of the upload components: service calls, chunk PUTs with progress, HEAD
    /// checks and (ranged) downloads.
    /// </summary>
    public static class WebRequestUtil
    {
        private const int TRANSFER_BUFFER_SIZE = 64 * 1024;

        /// <summary>
        /// A request with the given method through the proxy (none when null).
        /// </summary>
        public static HttpWebRequest CreateRequest(string url, string method, IWebProxy proxy)
        {
            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = method;
            if (proxy != null)
            {
                request.Proxy = proxy;
            }
            CustomizeRequest(request);
            TryAuthenticateConnection(request);
            return request;
        }

        public static HttpWebRequest CreateRequest(IWebProxy proxy, string method, string url, SortedList<string, string> headers, Stream data, long dataSize)
        {
            return CreateRequest(proxy, method, url, headers, data, dataSize, null);
        }

        /// <summary>
        /// A request that carries exactly dataSize bytes of data, read from its current position. The body
        /// is written here; dataSent gets the start position and the bytes sent so far after each block.
        /// </summary>
        public static HttpWebRequest CreateRequest(IWebProxy proxy, string method, string url, SortedList<string, string> headers, Stream data, long dataSize, Action<long, long> dataSent)
        {
            var request = CreateRequest(url, method, proxy);
            if (headers != null)
            {
                foreach (var header in headers)
                {
                    request.Headers[header.Key] = header.Value;
                }
            }

            request.ContentLength = dataSize;
            request.AllowWriteStreamBuffering = false;

            long initialPosition = data.Position;
            long totalSent = 0;
            var buffer = new byte[TRANSFER_BUFFER_SIZE];
            using (var requestStream = request.GetRequestStream())
            {
                while (totalSent < dataSize)
                {
                    int read = data.Read(buffer, 0, (int)Math.Min(buffer.Length, dataSize - totalSent));
                    if (read <= 0)
                    {
                        throw new EndOfStreamException(string.Format("Only {0} of {1} bytes could be read for the request.", totalSent, dataSize));
                    }
                    requestStream.Write(buffer, 0, read);
                    totalSent += read;
                    dataSent?.Invoke(initialPosition, totalSent);
                }
            }
            return request;
        }

        /// <summary>
        /// The settings that every request of the components shares.
        /// </summary>
        public static void CustomizeRequest(HttpWebRequest request)
        {
            // Storage and the services answer PUTs directly; waiting for 100-Continue only adds a delay.
            request.ServicePoint.Expect100Continue = false;
            if (string.IsNullOrEmpty(request.UserAgent))
            {
                request.UserAgent = "ElvaRia Upload Components";
            }
        }

        /// <summary>
        /// A proxy that has no credentials of its own is given the credentials of the current user.
        /// </summary>
        public static void TryAuthenticateConnection(HttpWebRequest request)
        {
            if (request.Proxy != null && request.Proxy.Credentials == null)
            {
                request.Proxy.Credentials = CredentialCache.DefaultCredentials;
            }
        }

        public static UriData GetUriData(IWebProxy proxy, Uri uri)
        {
            return GetUriData(proxy, uri, null, null);
        }

        /// <summary>
        /// GETs the address (the bytes from..to when given). A missing resource (404) gives Exists false;
        /// otherwise Stream is the open response stream, which the caller closes.
        /// </summary>
        public static UriData GetUriData(IWebProxy proxy, Uri uri, long? from, long? to)
        {
            var request = CreateRequest(uri.AbsoluteUri, "GET", proxy);
            if (from.HasValue && to.HasValue)
            {
                request.AddRange(from.Value, to.Value);
            }
            else if (from.HasValue)
            {
                request.AddRange(from.Value);
            }

            HttpWebResponse response;
            try
            {
                response = (HttpWebResponse)request.GetResponse();
            }
            catch (WebException e)
            {
                var errorResponse = e.Response as HttpWebResponse;
                if (errorResponse != null && errorResponse.StatusCode == HttpStatusCode.NotFound)
                {
                    errorResponse.Close();
                    return new UriData { Uri = uri, Exists = false, Length = 0 };
                }
                throw;
            }

            return new UriData
            {
                Uri = uri,
                Exists = true,
                Length = response.ContentLength,
                Stream = response.GetResponseStream()
            };
        }

        /// <summary>
        /// The bytes from..to (inclusive) of the address; a missing resource throws.
        /// </summary>
        public static UriData GetUriContent(IWebProxy proxy, Uri uri, long from, long to)
        {
            var data = GetUriData(proxy, uri, from, to);
            if (!data.Exists)
            {
                throw new WebException(string.Format("URI data doesn't exists. {0}", uri));
            }
            return data;
        }
    }
}
