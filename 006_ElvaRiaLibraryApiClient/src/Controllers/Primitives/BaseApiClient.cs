/*
 * Abstract base for API clients that creates a RestClient for the endpoint and a ServiceContainer
 * chained to the given provider. It answers GetService from that container and disposes the
 * container once on an explicit Dispose. There is no finalizer, so the container is disposed only
 * when Dispose is called.
 */
using System;
using System.ComponentModel.Design;
using RestSharp;

namespace ElvaRia.Library.Api.Client.Controllers.Primitives
{
    public abstract class BaseApiClient : IServiceProvider, IDisposable
    {
        private readonly ServiceContainer _serviceContainer;

        protected readonly RestClient RestClient;

        private bool _disposed;

        protected BaseApiClient(IServiceProvider serviceProvider, string endpoint)
        {
            RestClient = new RestClient(endpoint);
            _serviceContainer = new ServiceContainer(serviceProvider);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    try
                    {
                        _serviceContainer.Dispose();
                    }
                    catch (Exception ex)
                    {
                        // Callers get a plain Exception with the original message and no inner
                        // exception. Because this throws before _disposed is set, a later Dispose
                        // call tries again.
                        throw new Exception(ex.Message);
                    }
                }
                _disposed = true;
            }
        }

        public object GetService(Type serviceType)
        {
            if (_serviceContainer != null)
            {
                return _serviceContainer.GetService(serviceType);
            }
            return null;
        }
    }
}
