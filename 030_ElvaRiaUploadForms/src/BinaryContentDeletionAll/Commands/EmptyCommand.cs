/*
 * A command whose Execute does nothing and whose CanExecute returns true, the value the
 * constructor sets and nothing here changes. Service requests go to a private ServiceContainer
 * built on the parent provider, so any lookup it cannot answer is passed up to that parent.
 * Dispose and the finalizer both release that container once.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Commands
{
    using System;
    using System.ComponentModel.Design;
    using System.Windows.Input;
    using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
    using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;

    internal class EmptyCommand : IDisposable, IServiceProvider, ICommand
    {
        private bool disposed;
        /// <summary>
        /// Created in the constructor from the parent provider and disposed by Dispose(bool).
        /// </summary>
        private ServiceContainer services;
        private bool canExecute;
        private EventHandler canExecuteChangedHandler;

        #region Disposal

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Disposes the container whatever the disposing argument is. The disposed flag stops a
        /// second call from disposing it again, and any exception the container throws is ignored.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    this.services.Dispose();
                }
                catch
                {
                }

                this.disposed = true;
            }
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            return (this.services != null) ? this.services.GetService(serviceType) : null;
        }

        #endregion

        #region ICommand Interface

        bool ICommand.CanExecute(object parameter)
        {
            return this.canExecute;
        }

        event EventHandler ICommand.CanExecuteChanged
        {
            add { this.canExecuteChangedHandler += value; }
            remove { this.canExecuteChangedHandler -= value; }
        }

        void ICommand.Execute(object parameter)
        {
            return;
        }

        #endregion

        #region Construction and Destruction

        ~EmptyCommand()
        {
            this.Dispose(false);
        }

        public EmptyCommand(
                IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.canExecute = true;
        }

        #endregion
    }
}
