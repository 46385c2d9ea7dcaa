/*
 * Shared string constants for HTTP header names used in proxy authentication, server
 * identification and content ranges.
 */
using System;

namespace ElvaRia.Upload.Components.Net
{
    public class WebRequestHeaders
    {
        public const string Proxy_Authorization = "Proxy-Authorization";
        public const string WWW_Authenticate = "WWW-Authenticate";
        public const string SERVER = "Server";
        public const string CONTENT_RANGE = "Content-Range";
    }
}
