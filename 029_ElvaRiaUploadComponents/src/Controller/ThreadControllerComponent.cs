using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.Controller
{
    /// <summary>
    /// Component form of ThreadController, so a designer container can own and dispose it.
    /// </summary>
    public class ThreadControllerComponent : System.ComponentModel.Component, IProcedureController, IDisposable
    {
        /// <summary>
        /// Timeout when waiting for a thread to shutdown in millisecond
        /// </summary>
        private const int STOP_WAIT_TIMEOUT = 60000;

        private bool disposed;

        private System.ComponentModel.IContainer components;
        
        /// <summary>
        /// Processing thread
        /// </summary>
        private System.Threading.Thread hdlThdProc;

        #region Public Method
        
        public ThreadControllerComponent()
        {
            InitializeComponent();
        }
        
        public ThreadControllerComponent(IContainer container)
        {
            // A container that owns this component disposes it with disposing true, which aborts
            // the thread.
            container.Add(this);

            InitializeComponent();
        }

        #region IThreadController 成員

        public event EventHandler ProcedureStarted;

        public event EventHandler ProcedureAborted;

        public event EventHandler ProcedureFinished;

        /// <summary>
        /// Start thread with optionally a parameter object
        /// </summary>
        /// <param name="parameter"></param>
        public virtual void Start(object parameter)
        {
            // Any previous thread is aborted and waited for, up to 60 s, before a new one starts
            // with the parameter.
            this.Stop();

            this.hdlThdProc = new System.Threading.Thread(Run);
            this.hdlThdProc.Start(parameter);
        }

        /// <summary>
        /// Abort the working thread
        /// </summary>
        public virtual void Abort()
        {
            this.Stop(false);
        }

        /// <summary>
        /// Stop the worker thread and wait until finished or an error was return from the worker thread
        /// </summary>
        public virtual void Stop()
        {
            this.Stop(true);
        }
        #endregion
        #endregion

        #region Method to stop the thread

        /// <summary>
        /// Unlike ThreadController, there is no try here, so exceptions from Abort or Join reach
        /// the caller.
        /// </summary>
        protected virtual void Stop(bool waitForStop)
        {
                if (this.hdlThdProc == null)
                    return;

                if ((this.hdlThdProc.ThreadState & (System.Threading.ThreadState.Stopped | System.Threading.ThreadState.Aborted)) == 0)
                {
                    this.hdlThdProc.Abort();
                    // The Join is skipped when the target thread is the calling thread.
                    if (waitForStop && !this.hdlThdProc.Equals(System.Threading.Thread.CurrentThread))
                        this.hdlThdProc.Join(STOP_WAIT_TIMEOUT);
                }
        }

        #endregion
        #region Core

        /// <summary>
        /// This method is required to be overriden in inherit class
        /// to do the actual background procedure. If any additional parameters
        /// shall be defined in the inherite class.
        /// here is sample code to access the parameter (given by Start method)
        /// in your derived class:
        /// <code>
        /// TransferPodcastItemObject op = (TransferPodcastItemObject)parameter;
        /// </code>
        /// Method to be call as a separate thread
        /// </summary>
        /// <param name="parameter"></param>
        protected virtual void Run(object parameter)
        {
        }

        #endregion

        #region Event Handling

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

        /// <summary>
        /// This method is called when this component should release 
        /// all the resource they are using.
        /// </summary>
        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing)
        {
            // An explicit Dispose aborts without waiting. A finalizer call goes through Stop,
            // which aborts and waits up to 60 s on the finalizer thread.
            if (!this.disposed)
            {
                // Dispose all managed resources 
                if (disposing)
                {
                    if (this.components != null)
                    {
                        // Child components are disposed before the worker thread is aborted.
                        this.components.Dispose();
                    }

                    this.Abort();
                }
                else
                {
                    this.Stop();
                }

                this.disposed = true;
            }

            // this call is REQUIRED!
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
        }
    }
}
