/*
 * Fans a plain message out to IDisplayer targets in the same way ErrorMessageDisplayer does for
 * error messages: it implements IDisplayer itself, keeps a list of targets without duplicates, and
 * copies each changed Message to them in registration order.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal class MessageDisplayer
        : IDisposable, IServiceProvider, IDisplayer
    {
        #region Data
        bool disposed;
        ServiceContainer services;
        String message;
        List<IDisplayer> displayers;
        #endregion

        #region IDisposable
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposed flag makes repeated calls harmless; exceptions from disposing the container
        /// are swallowed, and the target list is left as it is.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!(disposed))
            {
                try
                {
                    services.Dispose();
                }
                catch { /*DO NOTHING*/}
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
        
        #region IDisplayer
        /// <summary>
        /// Only a changed value is forwarded, so a target registered later gets nothing until the
        /// text changes again. For example, Message set to A and then AddDisplayer(d): d sees
        /// nothing, and setting A again still does nothing.
        /// </summary>
        String IDisplayer.Message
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
        
        #region MessageDisplayer
        public MessageDisplayer(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.displayers = new List<IDisplayer>();
        }

        ~MessageDisplayer()
        {
            Dispose(false);
        }
        
        public void AddDisplayer(IDisplayer displayer)
        {
            List<IDisplayer> displayers = this.displayers;
            if (!(displayers.Contains(displayer)))
            {
                displayers.Add(displayer);
            }
        }
        
        /// <summary>
        /// A target that is not registered is ignored, so callers need no check before removing.
        /// </summary>
        public void RemoveDisplayer(IDisplayer displayer)
        {
            List<IDisplayer> displayers = this.displayers;
            if (displayers.Contains(displayer))
            {
                displayers.Remove(displayer);
            }
        }
        
        private void UpdateMessageInUi(String message)
        {
            foreach (IDisplayer displayer in this.displayers)
            {
                displayer.Message = message;
            }
        }
        #endregion
    }
}
