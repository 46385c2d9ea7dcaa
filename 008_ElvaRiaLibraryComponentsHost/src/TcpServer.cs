/*
 * Event data for a TCP server (socket, content, error and a Handled flag), plus an address and
 * port pair of parameters.
 */
using System;
using System.Net;
using System.Net.Sockets;

namespace ElvaRia.Library.Components.Host
{
    public class TcpServerEventArgs : EventArgs 
    {
        public Boolean Handled { get; set; }
        public Exception Error { get; set; }
        public Socket Handler { get; set; }
        public String Content { get; set; }
    }

    public class TcpServerParameters 
    {
        public IPAddress Address { get; set; }
        public Int32 Port { get; set; }
    }
}
