/*
 * Tracks a deletion process by polling a deleter service for its state on a thread-pool thread and
 * raising ProcessStateChanged with each non-null state. Start stamps the caller's parameter with a
 * new run number and queues Monitor; Stop only bumps that number. The polling loop and
 * RetrieveProcessState compare their stamped number with the shared processId, so only the most
 * recently started loop keeps running and a state fetched after Stop is never reported.
 * Communication errors are passed to an error message model and the loop retries after a delay.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Controllers {
    using Models;
    using ModelControllers;
    using System;
    using System.ComponentModel.Design;
    using System.Threading;
    using ElvaRia.Library.Components;
    using System.ServiceModel;

    internal class ClientDeletionProcessMonitor : IServiceProvider, IProcessMonitor, IDisposable {
        /// <summary>
        /// Set once the first Dispose call has run, so later calls do nothing.
        /// </summary>
        private bool disposed;
        private ServiceContainer services;
        private EventHandler<ProcessMonitorEventArgs> processStateChanged;
        /// <summary>
        /// Current run number; each loop keeps polling only while its parameter still carries this
        /// value.
        /// </summary>
        private int processId;
        private int stateRetrieveInterval;
        private int stateRetrieveIntervalIfError;

        #region IDisposable

        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Any exception from disposing the container is swallowed, so Dispose never fails here.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if (!this.disposed) {
                try { this.services.Dispose(); } catch { }

                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider

        /// <summary>
        /// Lookups go to the container, which falls back to the parent provider passed to the
        /// constructor.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType) {
            if (services != null) {
                return services.GetService(serviceType);
            }
            return null;
        }

        #endregion

        #region IProcessMonitor

        event EventHandler<ProcessMonitorEventArgs> IProcessMonitor.ProcessStateChanged {
            add { this.processStateChanged += value; }
            remove { this.processStateChanged -= value; }
        }

        void IProcessMonitor.Start(ProcessMonitorParameter para) {
            // The parameter object is changed in place, so the caller sees the run number assigned
            // to it.
            para.ProcessId = Interlocked.Increment(ref this.processId);
            // Monitor runs on a pool thread, so handlers of ProcessStateChanged are called from
            // that thread, not the caller's.
            ThreadPool.QueueUserWorkItem(new WaitCallback(this.Monitor), para);
        }

        void IProcessMonitor.Stop() {
            // Ends any running loop at its next check without blocking or waiting for it; the
            // sleeping thread finishes its current delay first.
            Interlocked.Increment(ref this.processId);
        }

        #endregion

        #region Public

        /// <summary>
        /// Delay in milliseconds between polls, read on every loop pass, so a change takes effect
        /// after the current sleep.
        /// </summary>
        public int StateRetrieveInterval {
            get { return this.stateRetrieveInterval; }
            set {
                if (this.stateRetrieveInterval != value) {
                    this.stateRetrieveInterval = value;
                }
            }
        }

        /// <summary>
        /// Extra delay after a failed poll; it adds to the normal delay, so with both at 2048 a
        /// failed pass waits 4096 ms.
        /// </summary>
        public int StateRetrieveIntervalIfError {
            get { return this.stateRetrieveIntervalIfError; }
            set {
                if (this.stateRetrieveIntervalIfError != value) {
                    this.stateRetrieveIntervalIfError = value;
                }
            }
        }

        public ClientDeletionProcessMonitor(IServiceProvider parentProvider) {
            // Services not registered here are looked up in the parent provider.
            this.services = new ServiceContainer(parentProvider);
            this.processId = 0;
            this.stateRetrieveInterval = 2048;
            this.stateRetrieveIntervalIfError = 2048;
        }

        #endregion

        #region Destructor

        ~ClientDeletionProcessMonitor() {
            Dispose(false);
        }

        #endregion

        #region Private

        private void OnProcessStateChanged(ProcessMonitorEventArgs e) {
            if (this.processStateChanged != null) {
                this.processStateChanged(this, e);
            }
        }

        private void DisplayErrorMessage(string message) {
            // The error is handed on by creating a model under the shared service GUID and setting
            // its message.
            var errorSender = this.GetService<ErrorMessageModelController>();
            var serviceGuid = BasicServiceProvider.ServiceGuid;
            var errorMessage = (ErrorMessageModel)((IModelController)errorSender).CreateModel(
                new ErrorMessageModelController.Parameter { ServiceGuid = serviceGuid });
            errorMessage.Message = message;
        }

        private void RetrieveProcessState(ProcessMonitorParameter para) {
            try {
                var client = this.GetService<ILibraryContentDeleter>();
                // A null state yields no event and no error; the loop sleeps and polls again.
                var state = client.GetState();
                if (state == null) {
                    return;
                }
                
                // Checked after the remote call, so a state arriving after Stop or a newer Start
                // is dropped and the loop is told to end.
                if (para.ProcessId != this.processId) {
                    throw new OperationCanceledException();
                }
                
                OnProcessStateChanged(new ProcessMonitorEventArgs { 
                    LibraryContentDeletionState = state 
                });
            } catch (OperationCanceledException) {
                // Cancellation is rethrown untouched so Monitor can tell it from real failures.
                throw;
            } catch (EndpointNotFoundException) {
                string message = String.Format("Unable to connect to ElvaRia Publisher Service to update deletion state.");
                DisplayErrorMessage(message);
                // Every failure is reported and then rethrown so Monitor applies the error delay.
                throw;
            } catch (CommunicationException cex) {
                string message = String.Format("Error occurred while monitoring process state. Error: {0}.", cex.Message);
                DisplayErrorMessage(message);
                throw;
            } catch (Exception ex) {
                string message = String.Format("Error occurred while monitoring process state. Error: {0}.", ex.Message);
                DisplayErrorMessage(message);
                throw;
            }
        }

        private void Monitor(object state) {
            ProcessMonitorParameter para = (ProcessMonitorParameter)state;
            try {
                // Exits once Stop or a newer Start has changed processId.
                while (para.ProcessId == this.processId) {
                    try {
                        RetrieveProcessState(para);
                    } catch (OperationCanceledException) {
                        // Cancel the monitor
                        break;
                    } catch {
                        // Ignore anything and do it again
                        Thread.Sleep(this.stateRetrieveIntervalIfError);
                    }
                    // Also runs after a failed pass, directly following the error delay.
                    Thread.Sleep(this.stateRetrieveInterval);
                }
            } catch (Exception ex) {
                string message = String.Format("Monitoring process failed to retrieve process state. Error: {0}.", ex.Message);
                DisplayErrorMessage(message);
            }
        }
        
        #endregion
    }
}
