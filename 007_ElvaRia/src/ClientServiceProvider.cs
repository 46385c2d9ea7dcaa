using System;
using System.ComponentModel.Design;
using ElvaRia.Library.Components.Client.Controllers;

namespace ElvaRia.Library.Components.Client
{
    /// <summary>
    /// Static factory of the basic services of a library-server client: the command socket, the
    /// server setting manager that finds the server, and the online info manager over both.
    /// </summary>
    public static class ClientServiceProvider
    {
        public static ServiceContainer CreateBasicService(IServiceProvider parentProvider)
        {
            ServiceContainer container = new ServiceContainer(parentProvider);

            container.AddService(typeof(SyncSocket), new SyncSocket(container));
            container.AddService(typeof(IServerSettingManager), new ServerSettingManager(container));
            container.AddService(typeof(IOnlineInfoManager), new RemoteOnlineInfoManager(container));

            return container;
        }
    }
}
