/*
 * Base for hosts that may run only once per HostId. StartHosting takes a system-wide named mutex
 * and, if this instance created it, has the subclass open its WCF ServiceHost. StopHosting closes
 * that host and releases the mutex, and Dispose runs both and then disposes the service container.
 * Start and stop are bracketed by ThreadSafeAccessor on hostControlLock.
 */
using System;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Threading;
using sc = System.Configuration;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Accelerate.Services;
using cd = System.ComponentModel.Design;
using ss = System.Security;

namespace ElvaRia.Upload.Accelerate.HostLogic.Controllers
{
    internal abstract class SingletonLocalHost : IDisposable, IServiceProvider
    {
        public Uri ServerUri { get; set; }
        public string HostId { get; set; }
        public string HostName { get; set; }

        public SingletonLocalHost(IServiceProvider parentProvider)
        {
            // Lookups not found here fall through to parentProvider, which is how the ILogWriter
            // used on start failure can come from the parent.
            services = new cd.ServiceContainer(parentProvider);

            hostControlLock = 0;
            hostStarted = false;
        }

        ~SingletonLocalHost()
        {
            Dispose(false);
        }

        public bool StartHosting()
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref hostControlLock);

                // A repeat call after success returns true without touching the mutex again.
                if (hostStarted)
                {
                    return true;
                }

                // Throws ArgumentException when HostId is null or empty; that is outside the inner
                // try, so it leaves StartHosting after the finally runs.
                AquireLock();
                // False when the mutex named HostId already existed, for example in a second
                // process started with the same ID, so this instance declines to host.
                if (!acquired)
                {
                    ReleaseLock();

                    return false;
                }

                try
                {
                    this.CreateAndStartHost();
                    hostStarted = true;

                    return true;
                }
                catch (Exception ex)
                {
                    // Drops the mutex so a later attempt, here or in another process, can try
                    // again.
                    ReleaseLock();

                    ILogWriter logWriter = this.GetService<ILogWriter>();
                    if (logWriter != null) logWriter.WriteError(ex, String.Format("unable to start hosting: {0}", HostName)
                        , "{38871648-F5C6-4DAE-B9F5-364DF058AF8E}");

                    return false;
                }
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref hostControlLock);
            }
        }

        protected abstract void CreateAndStartHost();

        public void StopHosting()
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref hostControlLock);

                if (host != null)
                {
                    host.Close();
                    host = null;
                }

                // Runs even when no host was opened, as for a subclass whose CreateAndStartHost
                // does nothing.
                ReleaseLock();

                hostStarted = false;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref hostControlLock);
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // Each step is caught on its own so one failure does not skip the rest; the disposed
            // flag makes repeated calls, including from finalizers, do nothing.
            if (!disposed)
            {
                try
                {
                    StopHosting();
                }
                catch
                {
                }

                try
                {
                    // Matters when StopHosting threw before reaching ReleaseLock; otherwise
                    // instanceMutex is already null and this does nothing.
                    ReleaseLock();
                }
                catch
                {
                }

                try
                {
                    services.Dispose();
                }
                catch
                {
                }

                disposed = true;
            }
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }

            return null;
        }
     
        protected ServiceHost host;
        bool disposed;
        cd.ServiceContainer services;
        bool acquired;
        Mutex instanceMutex;
        int hostControlLock;
        bool hostStarted;

        void AquireLock()
        {
            if (string.IsNullOrEmpty(HostId))
            {
                throw new System.ArgumentException("Host ID is missing.");
            }

            // Ownership is granted only when this call creates the mutex, which is also what sets
            // acquired to true.
            instanceMutex = new Mutex(true, HostId, out acquired);
        }

        void ReleaseLock()
        {
            if (instanceMutex != null)
            {
                try
                {
                    // Fails when the calling thread does not own the mutex, for example after
                    // acquired came back false; swallowed so Close still runs.
                    instanceMutex.ReleaseMutex();
                }
                catch
                {

                }

                try
                {
                    instanceMutex.Close();
                }
                catch
                {
                }
                finally
                {
                    instanceMutex = null;
                }
            }
        }

    }
}
