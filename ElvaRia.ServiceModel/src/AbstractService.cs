using System;

namespace ElvaRia.ServiceModel
{
    /// <summary>
    /// Base of the container's services: Site is the container that hosts the service. The base
    /// methods have nothing to start or stop; overrides do their own work and then call them.
    /// </summary>
    public abstract class AbstractService : IService
    {
        public IServiceProvider Site { get; set; }

        public virtual void InitializeService()
        {
        }

        public virtual void UninitializeService()
        {
        }
    }
}
