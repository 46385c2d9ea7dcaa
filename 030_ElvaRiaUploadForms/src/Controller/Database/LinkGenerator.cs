/*
 * Base for link generators: it owns a service container chained to a parent provider and a link
 * controller that subclasses use to build links, and releases both on dispose.
 */
using ElvaRia.Upload.Components.Data;
using System;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components.Controller.Files;
using ElvaRia.Upload.Components.Controller.Database;

namespace ElvaRia.Upload.Forms.Controller.Database
{
    abstract class LinkGenerator : IDisposable, IServiceProvider
    {
        private bool disposed = false;
        protected ServiceContainer services;
        protected LinkController hdlCtrlLink;

        public abstract bool GenerateLinks(int intRecordId);

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Cleanup runs once, guarded by the disposed flag; the link controller goes first, then
        /// the container, whose exceptions are swallowed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (this.hdlCtrlLink != null)
                {
                    this.hdlCtrlLink.Dispose();
                }
                try
                {
                    this.services.Dispose();
                }
                catch
                {
                    // ignore exceptions
                }

                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Members

        /// <summary>
        /// Returns null when no container exists; otherwise the container answers, falling back to
        /// its parent for types it lacks.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        #endregion
        public LinkGenerator(IServiceProvider parentProvider)
        {
            // The caller's provider becomes the parent, so services registered higher up resolve
            // through this object.
            this.services = new ServiceContainer(parentProvider);
            this.hdlCtrlLink = new LinkController();
        }

        ~LinkGenerator()
        {
            this.Dispose(false);
        }
    }
}
