using System;
using System.ComponentModel.Design;
using System.Net;
using System.Net.Sockets;
using ElvaRia.Tests.UploadComponents;
using ElvaRia.Upload.Forms.ServerConnection;
using ElvaRia.Upload.Forms.ServerConnection.Controllers;
using ElvaRia.Upload.Forms.ServerConnection.ModelControllers;
using ElvaRia.Upload.Forms.ServerConnection.Models;
using Xunit;

namespace ElvaRia.Tests.UploadForms
{
    public class ServerStatusTests
    {
        private readonly ServiceContainer services = new ServiceContainer();
        private readonly ServerStatusModelController controller;

        public ServerStatusTests()
        {
            services.AddService(typeof(IServerStatusQuerier), new ServerStatusQuerier(services));
            controller = new ServerStatusModelController(services);
        }

        private ServerStatusModel Model(string name, string address)
        {
            return (ServerStatusModel)controller.CreateModel(new ServerStatusModelController.Parameter { Id = Guid.NewGuid(), ServerName = name, ServerAddress = address });
        }

        private static ServerStatusQueryingStatus Settled(ServerStatusModel model)
        {
            Wait.Until(() => model.ServerStatus != ServerStatusQueryingStatus.Running && model.ServerStatus != ServerStatusQueryingStatus.SearchingHost, 30000);
            return model.ServerStatus;
        }

        [Fact]
        public void A_malformed_address_or_name_is_reported_without_querying()
        {
            var model = Model(null, "300.1.2");
            controller.Refresh(model);
            Assert.Equal(ServerStatusQueryingStatus.InvalidServerAddress, model.ServerStatus);

            model.ServerAddress = null;
            model.ServerName = "bad name!";
            Assert.Equal(ServerStatusQueryingStatus.InvalidServerName, model.ServerStatus);
            Assert.Equal(ServerStatusQueryingStatus.InvalidServerName, model.ServerPingStatusModel.ProcessStatus);
        }

        [Fact]
        public void A_server_is_successful_only_when_it_accepts_the_connection()
        {
            var model = Model(null, "127.0.0.1");
            var server = new TcpListener(IPAddress.Loopback, 9053);
            server.Start();
            try
            {
                controller.Refresh(model);
                Assert.Equal(ServerStatusQueryingStatus.Successful, Settled(model));
            }
            finally
            {
                server.Stop();
            }

            controller.Refresh(model);
            Assert.Equal(ServerStatusQueryingStatus.Failed, Settled(model));

            var unknown = Model("no-such-server.invalid", null);
            controller.Refresh(unknown);
            Assert.Equal(ServerStatusQueryingStatus.HostNotFound, Settled(unknown));
        }
    }

    [Collection("ElvaRiaLibraryRegistry")]
    public class ServerSettingsTests : IDisposable
    {
        private readonly RegistryValues values = new RegistryValues(@"SOFTWARE\ElvaRia\ElvaRia Library",
            "AllowRemoteAdmin", "remoteServerIP", "remoteServerName", "remoteDataPath", "remoteDatabasePath", "RemoteLocalCachePath");

        public void Dispose() { values.Dispose(); }

        [Fact]
        public void Saved_settings_are_written_to_the_library_key_and_read_back()
        {
            var services = new ServiceContainer();
            services.AddService(typeof(IServerSettingManager), new ServerSettingManager());
            var querier = new NetworkPathQuerier(services);
            IModelSyncMonitor monitor = new AllModelSyncMonitor(services);

            var access = new NetworkAccessModel { LocalServer = true };
            var binaries = new NetworkPathModel { LocalServer = true, NetworkAccessModel = access, NetworkPathType = NetworkPathTypes.BinaryDirPath };
            var remote = new ServerStatusModel { ServerAddress = "10.1.2.3", ServerName = "library1" };
            monitor.Register(access);
            monitor.Register(binaries);
            monitor.Register(remote);
            Assert.True(monitor.AreModelsSynchronized());

            access.RemoteAdminAllowed = true;
            access.Synchronized = false;
            binaries.Path = @"\\library1\ElvaRiaData$";
            binaries.Synchronized = false;
            remote.Synchronized = false;
            Assert.False(monitor.AreModelsSynchronized());
            monitor.Save();

            Assert.True(monitor.AreModelsSynchronized());
            var settings = new ServerSettingManager();
            Assert.Equal((true, "library1", "10.1.2.3"), (settings.GetAllowRemoteAdmin(), settings.GetServerName(), settings.GetServerAddress()));
            var retrieved = ((INetworkPathQuerier)querier).Query(new NetworkPathQueryParameter
            {
                Command = NetworkPathQueryParameter.Commands.Retrieve,
                NetworkPathModel = binaries,
                ServerStatusModel = new ServerStatusModel()
            });
            // Save keeps one trailing separator (the platform's).
            Assert.Equal((@"\\library1\ElvaRiaData$" + System.IO.Path.DirectorySeparatorChar, false), (retrieved.Path, retrieved.UseDefaultPath));
        }
    }
}
