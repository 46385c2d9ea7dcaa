using System;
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
        [Fact]
        public void Create_OpensTheEndpointNamedAfterTheContract()
        {
            // The test project's App.config names two endpoints for the contract; the one named after it listens here.
            var host = new ServiceHost(new EchoService());
            host.AddServiceEndpoint(typeof(IEchoService), new NetTcpBinding(SecurityMode.None), "net.tcp://127.0.0.1:28711/echo");
            host.Open();
            try
            {
                using (var reference = ClientFactory.Create<IEchoService>())
                {
                    Assert.Equal("echo:hi", reference.Client.Echo("hi"));
                }
            }
            finally
            {
                host.Abort();
            }
        }
    }
}
