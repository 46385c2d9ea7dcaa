/*
 * Queues online-data archiving requests and turns the outcome of each processed request into
 * archiving-completed or archiving-aborted events. ArchiveData, reachable only through the
 * IOnlineDataArchiver interface, queues the parameter under the OnlineDataArchivePara type. When
 * the base QueueManager reports a finished or failed process, the overrides read that parameter
 * back from the sending controller's services. They raise the matching event before letting the
 * base class continue.
 */
using System;

namespace ElvaRia.Upload.Components.Controller.Files
{
    internal class LocalCachingManager : QueueManager, IOnlineDataArchiver
    {
        #region event

        /// <summary>
        /// Backing delegates for the explicitly implemented interface events; subscribers can only
        /// attach through an IOnlineDataArchiver reference.
        /// </summary>
        private EventHandler<OnlineDataArchivingAbortedEventArgs> onlineDataArchivingAbortedHandler;
        private EventHandler<OnlineDataArchivingCompletedEventArgs> onlineDataArchivingCompletedHandler;

        #endregion

        #region overrides

        /// <summary>
        /// fired when the process is started
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected override void OnProcessStarted(object sender, EventArgs e)
        {
            base.OnProcessStarted(sender, e);
        }

        /// <summary>
        /// fired when the process is done successfully
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected override void OnProcessCompleted(object sender, EventArgs e)
        {
            // The sender must be a ProcessControllerInThreadPool or the cast throws. The event is
            // raised only when that controller holds an OnlineDataArchivePara, so other queued
            // work just reaches the base handler.
            OnlineDataArchivePara para = ((ProcessControllerInThreadPool)sender).GetService<OnlineDataArchivePara>();
            if (para != null)
            {
                this.OnOnlineDataArchivingCompleted(new OnlineDataArchivingCompletedEventArgs
                {
                    Para = para
                });
            }

            base.OnProcessCompleted(sender, e);
        }

        /// <summary>
        /// fired when the process has exceptions
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected override void OnProcessAborted(object sender, ProcessAbortedEventArgs e)
        {
            // Mirrors the completed path, but also forwards the exception from the abort arguments
            // alongside the parameter.
            OnlineDataArchivePara para = ((ProcessControllerInThreadPool)sender).GetService<OnlineDataArchivePara>();
            if (para != null)
            {
                this.OnOnlineDataArchivingAborted(new OnlineDataArchivingAbortedEventArgs
                {
                    Exception = e.Exception,
                    Para = para
                });
            }
            base.OnProcessAborted(sender, e);
        }

        private bool disposed = false;

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                this.disposed = true;
            }

            base.Dispose(disposing);
        }
        #endregion

        #region implements interface

        event EventHandler<OnlineDataArchivingAbortedEventArgs> IOnlineDataArchiver.OnlineDataArchivingAborted
        {
            add { this.onlineDataArchivingAbortedHandler += value; }
            remove { this.onlineDataArchivingAbortedHandler -= value; }
        }

        event EventHandler<OnlineDataArchivingCompletedEventArgs> IOnlineDataArchiver.OnlineDataArchivingCompleted
        {
            add { this.onlineDataArchivingCompletedHandler += value; }
            remove { this.onlineDataArchivingCompletedHandler -= value; }
        }

        void IOnlineDataArchiver.ArchiveData(OnlineDataArchivePara para)
        {
            // The type passed here is the key under which the controller later finds the parameter
            // with GetService<OnlineDataArchivePara>.
            QueueRequest(para, typeof(OnlineDataArchivePara));
        }

        protected virtual void OnOnlineDataArchivingAborted(OnlineDataArchivingAbortedEventArgs e) {
            if (this.onlineDataArchivingAbortedHandler != null) {
                this.onlineDataArchivingAbortedHandler(this, e);
            }
        }
        protected virtual void OnOnlineDataArchivingCompleted(OnlineDataArchivingCompletedEventArgs e) {
            if (this.onlineDataArchivingCompletedHandler != null) {
                this.onlineDataArchivingCompletedHandler(this, e);
            }
        }
        #endregion

        #region Constructor and Destructor

        public LocalCachingManager(IServiceProvider parentProvider)
            : base(parentProvider)
        {
        }

        ~LocalCachingManager()
        {
            Dispose(false);
        }

        #endregion
    }
}
