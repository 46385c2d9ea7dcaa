using System;
using System.Net;
using ElvaRia.Components.Configuration;
using ElvaRia.Library.Components.Client.Controllers;
using ElvaRia.Tests.SharedLibraries;
using Microsoft.Win32;
using Xunit;

namespace ElvaRia.Tests.LibraryClient
{
    /// <summary>ServerSettingManager finding the library server (port 9053) by the player setting and the registry.</summary>
    [Collection(LibraryServerCollection.Name)]
    public class ServerSettingManagerTests : IDisposable
    {
        private const string LibraryKey = @"SOFTWARE\ElvaRia\ElvaRia Library";
        private readonly RegistrySnapshot player = new RegistrySnapshot(CConfigTests.Root + "Player");
        private readonly RegistrySnapshot library = new RegistrySnapshot(LibraryKey);
        private static readonly IPEndPoint Server = new IPEndPoint(IPAddress.Loopback, 9053);

        public void Dispose()
        {
            player.Restore();
            library.Restore();
        }

        private static IServerSettingManager Manager(InstanceTypes type)
        {
            var services = new System.ComponentModel.Design.ServiceContainer();
            services.AddService(typeof(SyncSocket), new SyncSocket(services));
            return new ServerSettingManager(services) { InstanceType = type };
        }

        [Fact]
        public void Player_finds_the_server_by_name_and_stores_its_address()
        {
            CConfig.Player.ServerIP = "localhost";
            using (LibraryServerHost.Start(9053))
            {
                var manager = Manager(InstanceTypes.Player);
                Assert.Equal(Server, manager.GetServerEndPoint());
                Assert.True(manager.IsConnectable(Server));
            }
            Assert.Equal("127.0.0.1", CConfig.Player.ServerIP);
        }

        [Fact]
        public void Only_a_reachable_endpoint_is_cached()
        {
            CConfig.Player.ServerIP = "127.0.0.1";
            var manager = Manager(InstanceTypes.Player);
            Assert.Equal(Server, manager.GetServerEndPoint());   // configured, unprobed fallback
            Assert.False(manager.IsConnectable(Server));
            using (LibraryServerHost.Start(9053))
                Assert.Equal(Server, manager.GetServerEndPoint());
            CConfig.Player.ServerIP = "10.0.0.1";
            Assert.Equal(Server, manager.GetServerEndPoint());   // cached, no new lookup
        }

        [Fact]
        public void Manager_reads_the_remote_server_from_the_registry_and_a_bad_name_gives_null()
        {
            using (var key = Registry.LocalMachine.CreateSubKey(LibraryKey))
                key.SetValue("remoteServerIP", "127.0.0.2");
            Assert.Equal(new IPEndPoint(IPAddress.Parse("127.0.0.2"), 9053), Manager(InstanceTypes.Manager).GetServerEndPoint());

            CConfig.Player.ServerIP = "no-such-host.invalid";
            Assert.Null(Manager(InstanceTypes.Player).GetServerEndPoint());
        }
    }
}
