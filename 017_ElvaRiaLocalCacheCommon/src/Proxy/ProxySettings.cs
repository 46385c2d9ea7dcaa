using System;
using System.Net;

namespace ElvaRia.LocalCache.Common.Proxy
{
    /// <summary>
    /// HTTP proxy as the proxy form sends it: address (host name, IP or http URL), port and
    /// optional credentials.
    /// </summary>
    public class ProxySettings
    {
        public bool UseProxy { get; set; }
        public string HttpAddress { get; set; }
        public int HttpPort { get; set; }
        public bool UseAuthentication { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }

        /// <summary>
        /// A disabled proxy is always valid; an enabled one needs an address, a port in 1-65535 and,
        /// with authentication, a user name.
        /// </summary>
        public bool TryValidate(out string error)
        {
            error = null;
            if (!UseProxy)
                return true;
            if (string.IsNullOrWhiteSpace(HttpAddress))
                error = "Proxy address is required";
            else if (GetProxyUri() == null)
                error = "Proxy address is invalid";
            else if (HttpPort < 1 || HttpPort > 65535)
                error = "Proxy port must be between 1 and 65535";
            else if (UseAuthentication && string.IsNullOrWhiteSpace(Username))
                error = "Username is required";
            return error == null;
        }

        /// <summary>
        /// Null when the proxy is disabled; invalid settings throw ArgumentException.
        /// </summary>
        public IWebProxy ToWebProxy()
        {
            if (!UseProxy)
                return null;
            if (!TryValidate(out var error))
                throw new ArgumentException(error, nameof(HttpAddress));
            return new WebProxy(GetProxyUri())
            {
                Credentials = UseAuthentication ? new NetworkCredential(Username, Password) : null
            };
        }

        public ProxySettings Clone() => (ProxySettings)MemberwiseClone();

        private Uri GetProxyUri()
        {
            var address = HttpAddress.Trim();
            if (!address.Contains("://"))
                address = "http://" + address;
            if (!Uri.TryCreate(address, UriKind.Absolute, out var uri) || uri.Scheme != Uri.UriSchemeHttp || uri.HostNameType == UriHostNameType.Unknown)
                return null;
            return new UriBuilder(uri.Scheme, uri.Host, HttpPort).Uri;
        }
    }
}
