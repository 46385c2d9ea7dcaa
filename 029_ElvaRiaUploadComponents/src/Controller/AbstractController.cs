using System;
using System.ComponentModel;
using System.ComponentModel.Design;

namespace ElvaRia.Upload.Components.Controller
{
    /// <summary>
    /// Base class for coordinating the activities of different controls
    /// </summary>
    public abstract class AbstractController : IDisposable, IServiceProvider
    {
        /// <summary>
        /// True if the object has been disposed, otherwise, false.
        /// </summary>
        private bool disposed;

        /// <summary>
        /// Container for services
        /// </summary>
        private ServiceContainer services;
        #region Constructor

        /// <summary>
        /// Constructor
        /// </summary>
        public AbstractController()
        {
            // Base for controllers that expose an optional service container and procedure events.
            this.disposed = false;

            // With this constructor there is no container, and GetService returns null for every
            // type.
            this.services = null;
        }


        public AbstractController(IServiceProvider parentProvider)
            : this()
        {
            // Lookups not found here fall through to parentProvider.
            this.services = new ServiceContainer(parentProvider);
        }

        /// <summary>
        /// Destructor
        /// </summary>
        ~AbstractController()
        {
            this.Dispose(false);
        }

        #endregion
        #region Destructor and related

        /// <summary>
        /// Dispose this object
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Dispose pattern to ensure every resources are disposed.
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            if (this.disposed)
                return;

            if (disposing)
            {
                // The container is disposed only on an explicit Dispose, not from the finalizer.
                if(this.services != null)
                    this.services.Dispose();
            }

            this.disposed = true;
        }
        #endregion

        public object GetService(Type serviceType)
        {
            if (this.services == null)
                return null;

            return this.services.GetService(serviceType);
        }

        /// <summary>
        /// Fire when a procedure has started
        /// </summary>
        public event EventHandler ProcedureStarted;

        /// <summary>
        /// Fire when a procedure was aborted
        /// </summary>
        public event EventHandler ProcedureAborted;

        /// <summary>
        /// Fire when a procedure has completed
        /// </summary>
        public event EventHandler ProcedureFinished;

        #region Event Handling

        /// <summary>
        /// The handler is copied first so an unsubscribe on another thread cannot null it between
        /// the check and the call.
        /// </summary>
        protected virtual void OnProcedureStarted(EventArgs e)
        {
            EventHandler handler = this.ProcedureStarted;
            if (handler != null)
                handler(this, e);
        }

        protected virtual void OnProcedureAborted(EventArgs e)
        {
            EventHandler handler = this.ProcedureAborted;
            if (handler != null)
                handler(this, e);
        }

        protected virtual void OnProcedureFinished(EventArgs e)
        {
            EventHandler handler = this.ProcedureFinished;
            if (handler != null)
                handler(this, e);
        }

        #endregion
    }
}
