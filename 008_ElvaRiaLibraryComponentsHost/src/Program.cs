using System;
using System.Net;
using System.Threading;
using ElvaRia.Library.Components.Host.Controllers;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Net;

namespace ElvaRia.Library.Components.Host
{
    /// <summary>
    /// Start of the library-server host services: builds HostServiceProvider's services, serves their
    /// HTTP requests (binaries, packages, media, database, deletion) on a loopback port and runs until
    /// stopped (Ctrl+C or the end of the process).
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            IServiceProvider services = HostServiceProvider.CreateBasicServices(null);
            TcpServerParameters para = new TcpServerParameters() { Address = IPAddress.Loopback, Port = ServerUtil.GetLocalPort() };
            ITcpServer tcpServer = Start(services, para);
            Console.WriteLine("ElvaRia library host services at {0}", HostInfoManager.GetHostUrl(para.Address.ToString(), para.Port));

            ManualResetEvent stopped = new ManualResetEvent(false);
            Console.CancelKeyPress += delegate(object sender, ConsoleCancelEventArgs e) { e.Cancel = true; stopped.Set(); };
            stopped.WaitOne();

            tcpServer.Stop(para);
            return 0;
        }

        /// <summary>
        /// Starts the local TCP server at para with its accepted requests handed to the IRequestSocketHandler
        /// of services, and tells the deleter the server's address.
        /// </summary>
        public static ITcpServer Start(IServiceProvider services, TcpServerParameters para)
        {
            IServiceProvider tcpServices = LocalTcpServerServiceProvider.CreateBasicServices(services);
            ITcpServer tcpServer = tcpServices.GetService<ITcpServer>();
            tcpServer.RequestAccepted += delegate(object sender, TcpServerEventArgs e)
            {
                if (e.Handled)
                    return;

                IRequestSocketHandler handler = services.GetService<IRequestSocketHandler>();
                RequestSocketState state = HttpWebRequestUtil.GetState(e.Handler, e.Content);
                if (handler.CanHandle(state))
                {
                    handler.Handle(state);
                    e.Handled = true;
                }
            };
            tcpServer.Start(para);
            HostServiceProvider.SetLocalCacheServerAddress(para.Address, para.Port, services);
            return tcpServer;
        }
    }
}
