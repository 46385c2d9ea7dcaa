/*
 * Tracks a deletion process in the same process by subscribing to PropertyChanged on the deletion
 * state objects handed to Start, instead of polling. Each distinct state is subscribed once and
 * announced once with its starting parameter; later changes to CurrentChapterId, Message or
 * ProcessStatus raise ProcessStateChanged with that state. Stop unsubscribes from every state
 * registered so far and forgets them, so a following Start for the same state subscribes and
 * announces it again. The list of registered states is guarded by a lock, while events are raised
 * outside it.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Controllers {
    using Models;
    using ModelControllers;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using ElvaRia.Library.Components;

    internal class HostDeletionProcessMonitor : IServiceProvider, IProcessMonitor, IDisposable {
        private bool disposed;
        private ServiceContainer services;
        private EventHandler<ProcessMonitorEventArgs> processStateChanged;
        
        // Keeps the registered states in order to unregister them
        // when the process is stopped.
        private List<LibraryContentDeletionState> registeredStates;

        #region IDisposable

        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) {
            if (!this.disposed) {
                // Errors from disposing the container are swallowed; states still registered keep
                // their subscriptions.
                try { this.services.Dispose(); } catch { }
                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider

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
            bool newRegistered = false;
            var state = para.LibraryContentDeletionState;
            // The list doubles as the lock object; the check and add run together so two
            // concurrent Starts cannot subscribe the same state twice.
            lock (this.registeredStates) {
                // Contains uses the state's equality, so a second Start with an equal state is
                // ignored and raises no event.
                if (!this.registeredStates.Contains(state)) {
                    RegisterState(state);
                    this.registeredStates.Add(state);
                    newRegistered = true;
                }
            }
            // Raised outside the lock so handlers may call Start or Stop without deadlocking on
            // it.
            if (newRegistered) {
                // Only this first event carries the Parameter; events from property changes leave
                // it unset.
                OnProcessStateChanged(new ProcessMonitorEventArgs { 
                    LibraryContentDeletionState = state,
                    Parameter = para 
                });
            }
        }

        void IProcessMonitor.Stop() {
            lock (this.registeredStates) {
                // Unsubscribing before clearing keeps the handler from firing for states the
                // monitor no longer tracks.
                foreach (var state in this.registeredStates) {
                    UnregisterState(state);
                }
                this.registeredStates.Clear();
            }
        }
        #endregion 

        #region Public
        public HostDeletionProcessMonitor(IServiceProvider parentProvider) {
            this.services = new ServiceContainer(parentProvider);
            this.registeredStates = new List<LibraryContentDeletionState>();
        }
        #endregion

        #region Destructor
        ~HostDeletionProcessMonitor() {
            Dispose(false);
        }
        #endregion

        #region Private
        private void OnProcessStateChanged(ProcessMonitorEventArgs e) {
            if (this.processStateChanged != null) {
                this.processStateChanged(this, e);
            }
        }

        private void RegisterState(LibraryContentDeletionState libraryContentDeletionState) {
            libraryContentDeletionState.PropertyChanged += libraryContentDeletionState_PropertyChanged;
        }

        private void UnregisterState(LibraryContentDeletionState libraryContentDeletionState) {
            libraryContentDeletionState.PropertyChanged -= libraryContentDeletionState_PropertyChanged;
        }

        private void libraryContentDeletionState_PropertyChanged(object sender, PropertyChangedEventArgs e) {
            // The cast assumes only registered deletion states raise this handler, which
            // RegisterState ensures.
            LibraryContentDeletionState state = (LibraryContentDeletionState)sender;
            bool notify = false;
            // Changes to any other property are ignored; names are matched exactly and
            // case-sensitively.
            switch (e.PropertyName) {
                case "CurrentChapterId":
                    notify = true;
                    break;
                case "Message":
                    notify = true;
                    break;
                case "ProcessStatus":
                    notify = true;
                    break;
            }

            if (notify) {
                // Raised on whatever thread changed the state's property, and not under the lock.
                OnProcessStateChanged(new ProcessMonitorEventArgs {
                    LibraryContentDeletionState = state
                });
            }
        }
        #endregion
    }
}
