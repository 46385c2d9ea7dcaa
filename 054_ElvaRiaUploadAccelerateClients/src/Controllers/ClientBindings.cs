using System;
using System.Net.Sockets;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Xml;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers {
    /// <summary>
    /// The bindings of the COSA host endpoints (026's hosts use the same): net.tcp without transport
    /// security; the library file data endpoint streams its files with no size limit. Replies carry
    /// whole chapter lists and data streams: no reader quota limits them. A host that does not
    /// acknowledge the end of a (duplex) session holds up its closing for at most CLOSE_TIMEOUT_SECONDS.
    /// </summary>
    internal static class ClientBindings {
        const string STREAMED_ENDPOINT_NAME = "LibraryFileDataService";
        const int CLOSE_TIMEOUT_SECONDS = 5;

        public static Binding Create(string endpointConfigurationName) {
            NetTcpBinding binding = new NetTcpBinding(SecurityMode.None);
            binding.ReaderQuotas = XmlDictionaryReaderQuotas.Max;
            binding.MaxReceivedMessageSize = int.MaxValue;
            binding.MaxBufferSize = int.MaxValue;
            binding.CloseTimeout = TimeSpan.FromSeconds(CLOSE_TIMEOUT_SECONDS);
            if (endpointConfigurationName == STREAMED_ENDPOINT_NAME) {
                binding.TransferMode = TransferMode.Streamed;
                binding.MaxReceivedMessageSize = long.MaxValue;
                binding.MaxBufferSize = 65536;
            }
            return binding;
        }

        /// <summary>
        /// A host that cannot be reached, as WCF reports it (Mono reports it as the socket error).
        /// </summary>
        public static EndpointNotFoundException HostNotFound(Uri hostUri, SocketException ex) {
            return new EndpointNotFoundException(string.Format("Could not connect to {0}. {1}", hostUri, ex.Message), ex);
        }
    }
}
