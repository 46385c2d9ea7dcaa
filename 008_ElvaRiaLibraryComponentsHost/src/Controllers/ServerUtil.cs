/*
 * Networking helpers: one asks the operating system for a free loopback TCP port, the other tears
 * down a socket and ignores an error at any step.
 */
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Threading;

namespace ElvaRia.Library.Components.Host.Controllers {
    public static class ServerUtil
    {
        public static int GetLocalPort()
        {
            int localPort = 0;

            bool completed = false;
            TcpListener listener = null;
            try {
                // Port 0 lets the system pick an unused port. The listener must be started before
                // LocalEndpoint reports that port.
                listener = new TcpListener(IPAddress.Loopback, 0);
                listener.Start();

                var endpoint = (IPEndPoint)listener.LocalEndpoint;
                localPort = endpoint.Port;

                listener.Stop();

                completed = true;

                return localPort;
            }
            finally {
                // Reached only on an exception. The exception still reaches the caller, while a
                // pool thread tries up to three times to stop the listener and gives up silently.
                if (!completed) {
                    ThreadPool.QueueUserWorkItem(delegate(object state) {
                        for (int i = 0; i < 3; i++) {
                            try {
                                if (listener != null) listener.Stop();
                                return;
                            }
                            catch {
                            }
                        }
                    });
                }
            }
        }

        public static void CloseSocket(Socket handler) 
        {
            // Each step has its own try, so a failed shutdown still lets Close and Dispose run. A
            // null socket does nothing.
            try {
                if (handler != null) handler.Shutdown(SocketShutdown.Both);
            }
            catch { }

            try {
                if (handler != null) handler.Close();
            }
            catch { }

            try {
                if (handler != null) handler.Dispose();
            }
            catch { }
        }

    }
}
