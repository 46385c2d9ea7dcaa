/*
 * Contract for reading and setting HTTP proxy settings, exposing them as an IWebProxy, and
 * reporting whether a proxy is enabled.
 */
using System.Net;

namespace ElvaRia.LocalCache.Common.Proxy
{
    public interface IProxyProvider
    {
        IWebProxy GetHttpProxy();

        void SetHttpProxy(ProxySettings settings);

        ProxySettings GetProxySettings();

        bool IsProxyEnabled { get; }
    }
}
