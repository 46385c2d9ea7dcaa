/*
 * Fans one error message out to any number of registered IErrorMessageDisplayer targets while
 * implementing the same interface itself, so callers set a single Message and reach them all.
 * Targets are added and removed by reference, with duplicates ignored. Setting Message pushes the
 * new text to each target in registration order, but only when it differs from the stored text.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using System.Runtime.CompilerServices;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms.ViewModels;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal class ErrorMessageDisplayer
        : IDisposable, IServiceProvider, IErrorMessageDisplayer
    {
        #region Data
        bool disposed;
        ServiceContainer services;
        String message;
        /// <summary>
        /// Targets in registration order; each appears at most once because AddDisplayer skips ones
        /// already present.
        /// </summary>
        List<IErrorMessageDisplayer> errorMessageDisplayers;
        #endregion

        #region IDisposable
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!(disposed))
            {
                try
                {
                    services.Dispose();
                }
                catch { /*DO NOTHING*/ }
                disposed = true;
            }
        }
        #endregion

        #region IServiceProvider
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null) return services.GetService(serviceType);
            return null;
        }
        #endregion

        #region IErrorMessageDisplayer
        /// <summary>
        /// Compared with string equality, so setting the same text again does nothing. A target
        /// added after a message was set does not receive it until the text changes.
        /// </summary>
        String IErrorMessageDisplayer.Message
        {
            get { return message; }
            set
            {
                if (this.message != value)
                {
                    this.message = value;
                    UpdateMessageInUi(value);
                }
            }
        }
        #endregion
        
        #region ErrorMessageDisplayer
        public ErrorMessageDisplayer(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.errorMessageDisplayers = new List<IErrorMessageDisplayer>();
        }

        ~ErrorMessageDisplayer()
        {
            Dispose(false);
        }
        
        /// <summary>
        /// A target already in the list is ignored, so no target is notified twice for one change.
        /// </summary>
        public void AddDisplayer(IErrorMessageDisplayer errorMessageDisplayer)
        {
            List<IErrorMessageDisplayer> errorMessageDisplayers = this.errorMessageDisplayers;
            if (!(errorMessageDisplayers.Contains(errorMessageDisplayer)))
            {
                errorMessageDisplayers.Add(errorMessageDisplayer);
            }
        }
        
        public void RemoveDisplayer(IErrorMessageDisplayer errorMessageDisplayer)
        {
            List<IErrorMessageDisplayer> errorMessageDisplayers = this.errorMessageDisplayers;
            if (errorMessageDisplayers.Contains(errorMessageDisplayer))
            {
                errorMessageDisplayers.Remove(errorMessageDisplayer);
            }
        }
        
        /// <summary>
        /// Runs synchronously on the caller's thread, assigning the message to each target in turn.
        /// </summary>
        private void UpdateMessageInUi(String message)
        {
            foreach (IErrorMessageDisplayer errorMessageDisplayer in this.errorMessageDisplayers)
            {
                errorMessageDisplayer.Message = message;
            }
        }
        #endregion
    }
}
