using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using ElvaRia.ServiceModel;
using Xunit;

namespace ElvaRia.Tests.SharedLibraries
{
    [ServiceContract]
    public interface IEchoService
    {
        [OperationContract]
        string Echo(string text);
    }

    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single)]
    public class EchoService : IEchoService
    {
        public string Echo(string text) { return "echo:" + text; }
    }

    public class ClientFactoryTests
    {
        /// <summary>Runs in an application domain whose config names the endpoint.</summary>
        public class Caller : MarshalByRefObject
        {
            public string Call(string text)
            {
                using (var reference = ClientFactory.Create<IEchoService>())
                {
                    return reference.Client.Echo(text);
                }
            }
        }

        [Fact]
        public void Create_OpensTheEndpointNamedAfterTheContract()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            string address = "net.tcp://127.0.0.1:" + port + "/echo";
            string config = Path.Combine(Path.GetTempPath(), "clientfactory" + Guid.NewGuid().ToString("N") + ".config");
            File.WriteAllText(config,
                "<configuration><system.serviceModel><client>" +
                "<endpoint name=\"Other\" address=\"net.tcp://127.0.0.1:1/none\" binding=\"netTcpBinding\" bindingConfiguration=\"plain\" contract=\"" + typeof(IEchoService).FullName + "\" />" +
                "<endpoint name=\"IEchoService\" address=\"" + address + "\" binding=\"netTcpBinding\" bindingConfiguration=\"plain\" contract=\"" + typeof(IEchoService).FullName + "\" />" +
                "</client><bindings><netTcpBinding><binding name=\"plain\"><security mode=\"None\" /></binding></netTcpBinding></bindings>" +
                "</system.serviceModel></configuration>");
            var host = new ServiceHost(new EchoService());
            host.AddServiceEndpoint(typeof(IEchoService), new NetTcpBinding(SecurityMode.None), address);
            host.Open();
            AppDomain domain = null;
            try
            {
                domain = AppDomain.CreateDomain("clientfactory", null, new AppDomainSetup
                {
                    ApplicationBase = Path.GetDirectoryName(typeof(ClientFactory).Assembly.Location),
                    ConfigurationFile = config
                });
                var caller = (Caller)domain.CreateInstanceFromAndUnwrap(typeof(Caller).Assembly.Location, typeof(Caller).FullName);

                Assert.Equal("echo:hi", caller.Call("hi"));
            }
            finally
            {
                if (domain != null)
                    AppDomain.Unload(domain);
                host.Abort();
                File.Delete(config);
            }
        }
    }
}
