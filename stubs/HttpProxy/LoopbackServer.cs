// Base of the stand-ins in this folder: a TCP listener on 127.0.0.1 (a given or a free port) that serves each connection on the
// thread pool until disposed.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace HttpProxy
{
    public abstract class LoopbackServer : IDisposable
    {
        private readonly TcpListener listener;
        private volatile bool running;

        /// <summary>Port 0 takes a free port.</summary>
        protected LoopbackServer(int port = 0)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
        }

        public int Port => ((IPEndPoint)listener.LocalEndpoint).Port;

        protected void StartListening(string threadName)
        {
            listener.Start();
            running = true;
            new Thread(AcceptLoop) { IsBackground = true, Name = threadName }.Start();
        }

        public void Dispose()
        {
            running = false;
            listener.Stop();
        }

        private void AcceptLoop()
        {
            while (running)
            {
                TcpClient client;
                try { client = listener.AcceptTcpClient(); }
                catch { return; }
                ThreadPool.QueueUserWorkItem(_ => Serve(client));
            }
        }

        protected abstract void Serve(TcpClient client);

        protected static void Answer(Stream stream, string status, string extraHeaders, string contentType, string text)
        {
            byte[] body = Encoding.UTF8.GetBytes(text);
            byte[] head = Encoding.ASCII.GetBytes("HTTP/1.1 " + status + "\r\n" + extraHeaders + "Content-Type: " + contentType + "\r\nContent-Length: " + body.Length + "\r\nConnection: close\r\n\r\n");
            stream.Write(head, 0, head.Length);
            stream.Write(body, 0, body.Length);
            stream.Flush();
        }
    }
}
