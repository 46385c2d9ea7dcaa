using System;
using System.ComponentModel.Design;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    /// <summary>
    /// Owns a ServiceContainer chained to parentProvider. Services added to it are disposed with
    /// it, and lookups it cannot answer fall through to the parent.
    /// </summary>
    internal class OperationContextBase : IDisposable, IServiceProvider
    {
        #region Fields

        private bool disposed;

        /// <summary>
        /// Protected so subclasses can register their services from their constructors.
        /// </summary>
        protected ServiceContainer services;

        #endregion Fields

        #region Constructor

        /// <summary>
        /// initialize OperationContext
        /// </summary>
        public OperationContextBase(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        #endregion Constructor

        #region IDisposable Members

        public void Dispose()
        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing).
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // Check to see if Dispose has already been called.
            if (!disposed)
            {
                // Call the appropriate methods to clean up 
                // unmanaged resources here.
                // If disposing is false, 
                // only the following code is executed.
                try
                {
                    // Exceptions from disposing are ignored, so disposed is set and later calls do
                    // nothing.
                    services.Dispose();
                }
                catch
                {
                }

                // Note disposing has been done.
                disposed = true;
            }
        }

        #endregion IDisposable Members

        #region Destructor

        ~OperationContextBase()
        {
            // Do not re-create Dispose clean-up code here.
            // Calling Dispose(false) is optimal in terms of
            // readability and maintainability.
            Dispose(false);
        }

        #endregion Destructor

        #region IServiceProvider Members

        /// <summary>
        /// This is an explicit implementation, so callers must hold an IServiceProvider reference
        /// to use it.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        #endregion IServiceProvider Members
    }
}
