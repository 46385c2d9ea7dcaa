/*
 * Registers an endpoint with an interval and returns a Guid used to unregister it.
 */
using System;
using System.Net;

namespace ElvaRia.Library.Components.Host
{
    public interface IEchoService 
    {
        Guid Register(EndPoint endpoint, TimeSpan interval);
        void Unregister(Guid echoGuid);
    }
}
