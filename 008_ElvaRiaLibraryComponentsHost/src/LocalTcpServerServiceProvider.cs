/*
 * Builds a ServiceContainer chained to the parent provider and registers a SocketTcpServer as its
 * ITcpServer service; the server itself receives the parent provider, not the new container.
 */
using System;
using System.ComponentModel.Design;

using ElvaRia.Library.Components.Host.Controllers.SocketService;

namespace ElvaRia.Library.Components.Host
{
    public static class LocalTcpServerServiceProvider
    {
        public static IServiceProvider CreateBasicServices(IServiceProvider parentProvider)
        {
            ServiceContainer services = new ServiceContainer(parentProvider);

            // Add basic services.
            ITcpServer clsTcpServer = new SocketTcpServer(parentProvider);
            services.AddService(typeof(ITcpServer), clsTcpServer);

            return services;
        }
    }
}
