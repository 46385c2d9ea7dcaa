using System;
using System.Configuration;
using System.Linq;
using System.ServiceModel;
using System.ServiceModel.Configuration;

namespace ElvaRia.ServiceModel
{
    /// <summary>
    /// Opens WCF clients from the application's configuration: the client endpoint named after
    /// the contract (its name or full name), else the first endpoint configured for the contract.
    /// </summary>
    public static class ClientFactory
    {
        public static ClientReference<T> Create<T>() where T : class
        {
            string endpointName = "*";
            var client = ConfigurationManager.GetSection("system.serviceModel/client") as ClientSection;
            if (client != null)
            {
                ChannelEndpointElement endpoint = client.Endpoints.Cast<ChannelEndpointElement>()
                    .FirstOrDefault(e => e.Name == typeof(T).Name || e.Name == typeof(T).FullName);
                if (endpoint != null)
                    endpointName = endpoint.Name;
            }
            var factory = new ChannelFactory<T>(endpointName);
            try
            {
                T channel = factory.CreateChannel();
                ((ICommunicationObject)channel).Open();
                return new ClientReference<T>(factory, channel);
            }
            catch
            {
                factory.Abort();
                throw;
            }
        }
    }

    /// <summary>Holds an open WCF client; Dispose closes it, or aborts it when it has faulted.</summary>
    public sealed class ClientReference<T> : IDisposable where T : class
    {
        readonly ChannelFactory<T> _factory;

        internal ClientReference(ChannelFactory<T> factory, T client)
        {
            _factory = factory;
            Client = client;
        }

        public T Client { get; private set; }

        public void Dispose()
        {
            Close((ICommunicationObject)Client);
            Close(_factory);
        }

        static void Close(ICommunicationObject communicationObject)
        {
            if (communicationObject == null)
                return;
            try
            {
                if (communicationObject.State == CommunicationState.Faulted)
                    communicationObject.Abort();
                else
                    communicationObject.Close();
            }
            catch (CommunicationException)
            {
                communicationObject.Abort();
            }
            catch (TimeoutException)
            {
                communicationObject.Abort();
            }
        }
    }
}
