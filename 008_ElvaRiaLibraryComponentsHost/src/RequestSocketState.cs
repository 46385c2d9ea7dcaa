/*
 * Per-request record: the raw instruction and sending socket, the chosen handler, and HTTP details
 * such as verb, URL, protocol version, keep-alive and byte range.
 */
using System;
using System.Net.Sockets;

namespace ElvaRia.Library.Components.Host
{
    public class RequestSocketState
    {
        /// <summary>
        /// NONE is 0, so a new state's verb is NONE until it is set. ProtocolType likewise starts
        /// as Unknown.
        /// </summary>
        public enum HttpVerbs { NONE = 0, GET = 1, HEAD = 2, POST = 3 }
        public enum ProtocolTypes { Unknown = 0, Http = 1 }

        public class RawData
        {
            public String Instruction { get; set; }
            public Socket Sender { get; set; }
        }

        public RequestSocketState.RawData InitialData { get; set; }
        public IRequestSocketHandler Handler { get; set; }
        public RequestSocketState.HttpVerbs HttpVerb { get; set; }
        public String ReferenceUrl { get; set; }
        public RequestSocketState.ProtocolTypes ProtocolType { get; set; }
        public Version ProtocolTypeVersion { get; set; }
        public Boolean KeepAlive { get; set; }
        public Boolean Ranged { get; set; }
        public Int64? RangeStart { get; set; }
        public Int64? RangeEnd { get; set; }
    }
}
