using System;
using System.ComponentModel.Design;
using System.ServiceModel;
using ElvaRia.Tests.UploadAccelerateServices;
using ElvaRia.Tests.UploadAccelerateUiLogic;
using ElvaRia.Upload.Accelerate.HostLogic;
using ElvaRia.Upload.Accelerate.HostLogic.Controllers;
using ElvaRia.Upload.Accelerate.Services;
using ElvaRia.Upload.Accelerate.UiLogic.Controllers;
using Xunit;

namespace ElvaRia.Tests.UploadAccelerateHostLogic
{
    [Collection("ElvaRiaLibraryRegistry")]
    public class HostLogicTests
    {
        [Fact]
        public void On_an_unactivated_library_server_the_hosts_stop_at_the_activation_check()
        {
            using (new UnactivatedServer())
            {
                var refusal = Assert.ThrowsAny<Exception>(() => HostServiceInitializer.InitializeLocalHosts(null));
                Assert.Contains("run the activation wizard", refusal.Message);
                Assert.Null(ServerServiceProvider.Services.GetService(typeof(FileSearcherLocalHost)));
            }
        }

        [Fact]
        public void Off_the_library_server_no_host_is_set_up()
        {
            using (var server = new UnactivatedServer())
            {
                System.IO.File.Delete(server.Dir.File("CVDB.mdb")); // the database is not on this machine
                var services = ServerServiceProvider.Services;
                HostServiceInitializer.InitializeLocalHosts(null);
                Assert.Same(services, ServerServiceProvider.Services);
            }
        }

        [Fact]
        public void One_instance_per_host_id()
        {
            string id = "Global\\{" + Guid.NewGuid() + "}";
            using (var first = new ServiceHostApplication(null) { HostId = id })
            using (var second = new ServiceHostApplication(null) { HostId = id })
            {
                Assert.True(first.StartHosting());
                Assert.False(second.StartHosting());
                first.StopHosting();
                Assert.True(second.StartHosting());
            }
            Assert.Throws<ArgumentException>(() => new ServiceHostApplication(null).StartHosting());
        }
    }

    /// <summary>Reads the service elements of App.config, so it runs in a collection of its own, ahead of System.Web.</summary>
    public class HostAddressTests
    {
        [Fact]
        public void The_client_reaches_the_host_at_its_address_and_the_unactivated_service_refuses()
        {
            // As HostServiceInitializer sets a host up, on the service and binding of the App.config.
            using (var search = new FileSearcherLocalHost(null) { ServerUri = new Uri("net.tcp://127.0.0.1:28126"), HostId = "Global\\{" + Guid.NewGuid() + "}" })
            {
                Assert.True(search.StartHosting());
                using (var inspector = InspectorFactory.CreateHostCommunicationInspector(new ServiceContainer(), new Messages(), new Uri("net.tcp://127.0.0.1:28126/")))
                    Assert.Throws<FaultException>(() => inspector.Inspect());
            }
        }
    }
}
