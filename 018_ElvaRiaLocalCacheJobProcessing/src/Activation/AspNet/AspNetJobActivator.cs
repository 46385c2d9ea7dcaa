using System;
using Microsoft.Extensions.DependencyInjection;

namespace ElvaRia.LocalCache.JobProcessing.Activation.AspNet
{
    /// <summary>
    /// Takes job instances from the application's services, in a service scope per job; a type that is not
    /// registered is created with its constructor arguments from the services.
    /// </summary>
    public class AspNetJobActivator : IJobActivator
    {
        private readonly IServiceProvider _serviceProvider;

        public AspNetJobActivator(IServiceProvider serviceProvider)
        {
            _serviceProvider = serviceProvider;
        }

        public IJobActivatorScope BeginScope() => new Scope(_serviceProvider.CreateScope());

        private sealed class Scope : IJobActivatorScope
        {
            private readonly IServiceScope _scope;

            public Scope(IServiceScope scope)
            {
                _scope = scope;
            }

            public object Resolve(Type type) => ActivatorUtilities.GetServiceOrCreateInstance(_scope.ServiceProvider, type);

            public void Dispose() => _scope.Dispose();
        }
    }
}
