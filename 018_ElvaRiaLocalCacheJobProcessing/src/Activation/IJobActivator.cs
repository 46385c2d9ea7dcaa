using System;

namespace ElvaRia.LocalCache.JobProcessing.Activation
{
    /// <summary>
    /// Gives the instances that jobs run on; each job gets its own scope.
    /// </summary>
    public interface IJobActivator
    {
        IJobActivatorScope BeginScope();
    }

    public interface IJobActivatorScope : IDisposable
    {
        object Resolve(Type type);
    }
}
