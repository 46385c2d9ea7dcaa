using System;
using System.ComponentModel.Design;
using System.ServiceModel;
using System.Threading;
using ElvaRia.Library.Components;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    /// <summary>
    /// Polls the deletion service (ILibraryContentDeleter.GetState) on a thread-pool thread and
    /// raises ProcessStateChanged with each state it gets. processId works as a generation number:
    /// each Start or Stop bumps it, and a loop keeps running only while it still holds the value it
    /// was started with.
    /// </summary>
    internal class DeletionProcessMonitor : IServiceProvider, IProcessMonitor, IDisposable
    {
        private bool disposed;
        private ServiceContainer services;
        private EventHandler<ProcessMonitorEventArgs> processStateChanged;
        private int processId;

        public DeletionProcessMonitor(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.processId = 0;
            // Both intervals are in milliseconds.
            this.StateRetrieveInterval = 2048;
            this.StateRetrieveIntervalIfError = 2048;
        }

        ~DeletionProcessMonitor()
        {
            Dispose(false);
        }

        public int StateRetrieveInterval { get; set; }

        public int StateRetrieveIntervalIfError { get; set; }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try { this.services.Dispose(); } catch { }
                this.disposed = true;
            }
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            return this.services != null ? this.services.GetService(serviceType) : null;
        }

        event EventHandler<ProcessMonitorEventArgs> IProcessMonitor.ProcessStateChanged
        {
            add { this.processStateChanged += value; }
            remove { this.processStateChanged -= value; }
        }

        /// <summary>
        /// Starting again also ends any earlier loop, since the id that loop holds no longer
        /// matches.
        /// </summary>
        void IProcessMonitor.Start()
        {
            int id = Interlocked.Increment(ref this.processId);
            ThreadPool.QueueUserWorkItem(this.Monitor, id);
        }

        void IProcessMonitor.Stop()
        {
            Interlocked.Increment(ref this.processId);
        }

        private void OnProcessStateChanged(ProcessMonitorEventArgs e)
        {
            if (this.processStateChanged != null)
            {
                this.processStateChanged(this, e);
            }
        }

        private void DisplayErrorMessage(string message)
        {
            IErrorMessageDisplayer displayer = this.GetService<IErrorMessageDisplayer>();
            if (displayer != null)
            {
                displayer.Message = message;
            }
        }

        /// <summary>
        /// A null state means there is nothing to report; a state that arrives after Stop or a newer
        /// Start is dropped.
        /// </summary>
        private void RetrieveProcessState(int id)
        {
            try
            {
                LibraryContentDeletionState state = this.GetService<ILibraryContentDeleter>().GetState();
                if (state == null)
                {
                    return;
                }
                if (id != this.processId)
                {
                    throw new OperationCanceledException();
                }
                OnProcessStateChanged(new ProcessMonitorEventArgs { State = state });
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (EndpointNotFoundException)
            {
                DisplayErrorMessage("Unable to connect to ElvaRia Publisher Service to update deletion state.");
                throw;
            }
            catch (Exception ex)
            {
                DisplayErrorMessage(string.Format("Error occurred while monitoring process state. Error: {0}.", ex.Message));
                throw;
            }
        }

        private void Monitor(object state)
        {
            int id = (int)state;
            while (id == this.processId)
            {
                try
                {
                    RetrieveProcessState(id);
                }
                catch (OperationCanceledException)
                {
                    break;
                }
                catch
                {
                    Thread.Sleep(this.StateRetrieveIntervalIfError);
                }
                Thread.Sleep(this.StateRetrieveInterval);
            }
        }
    }
}
