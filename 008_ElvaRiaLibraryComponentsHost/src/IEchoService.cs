using System;
using System.Net;
using ElvaRia.Library.Components.Logging;
using ElvaRia.Library.Components.Logging.The.Contexts;
using ElvaRia.Library.Components.Logging.The.Formats;
using ElvaRia.Library.Components.Logging.The.Loggers.Dispatchers;

namespace ElvaRia.Library.Components.Host
{
    /// <summary>
    /// Register returns a Guid that must be passed to Unregister to stop the echo to that endpoint.
    /// </summary>
    public interface IEchoService 
    {
        Guid Register(EndPoint endpoint, TimeSpan interval);
        void Unregister(Guid echoGuid);
    }
}
