using System;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.Controller
{
    /// <summary>
    /// Runs Run on a dedicated thread for each Start and stops it with Thread.Abort.
    /// </summary>
    public abstract class ThreadController : IProcedureController, IDisposable
    {
        /// <summary>
        /// Timeout when waiting for a thread to shutdown in millisecond
        /// </summary>
        private const int STOP_WAIT_TIMEOUT = 60000;

        private bool disposed;

        /// <summary>
        /// Processing thread
        /// </summary>
        private System.Threading.Thread hdlThdProc;
        
        #region Public Method

        /// <summary>
        /// This method is required to be overriden in inherit class
        /// to do the actual background procedure. If any additional parameters
        /// shall be defined in the inherite class.
        /// </summary>
        /// <param name="parameter"></param>
        protected abstract void Run(object parameter);

        #region IThreadController 成員

        public event EventHandler ProcedureStarted;

        public event EventHandler ProcedureAborted;

        public event EventHandler ProcedureFinished;

        /// <summary>
        /// True if the instance has been disposed
        /// </summary>
        public bool Disposed
        {
            get
            {
                return this.disposed;
            }
        }

        /// <summary>
        /// True while the thread exists and has not reached Stopped or Aborted, including while an
        /// abort is pending.
        /// </summary>
        public bool Running
        {
            get
            {
                if(this.hdlThdProc != null &&
                    (this.hdlThdProc.ThreadState & 
                    (System.Threading.ThreadState.Stopped|System.Threading.ThreadState.Aborted)) == 0)
                    return true;
                else
                    return false;
            }
        }
        
        public ThreadController()
        {
            this.disposed = false;
            this.hdlThdProc = null;
        }

        ~ThreadController()
        {
            // Do NOT do disposing when this method is called because the managed
            // resources have no guarantee to be not dispose yet.
            Dispose(false);
        }

        /// <summary>
        /// Clean up this object and release used resources
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Clean up this object and release used resources
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (this.disposed)
                return;

            // This aborts without waiting, and it also runs from the finalizer.
            this.Abort();

            this.disposed = true;
        }

        /// <summary>
        /// Start thread with optionally a parameter object
        /// </summary>
        /// <param name="parameter"></param>
        public virtual void Start(object parameter)
        {
            // Any previous thread is stopped first, with a wait of up to 60 s; every Start makes a
            // new thread, which gets the parameter.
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

        /// <summary>
        /// Wait until the thread has stopped
        /// </summary>
        public virtual void Wait()
        {
            // This waits without a limit, and does nothing before the first Start.
            if (this.hdlThdProc != null)
                this.hdlThdProc.Join();
        }

        #endregion
        #endregion

        #region Method to stop the thread

        protected virtual void Stop(bool waitForStop)
        {
            try
            {
                if (this.hdlThdProc == null)
                    return;

                // Only a thread that has not finished is aborted.
                if ((this.hdlThdProc.ThreadState & (System.Threading.ThreadState.Stopped | System.Threading.ThreadState.Aborted)) == 0)
                {
                    this.hdlThdProc.Abort();
                    // The wait is limited to 60000 ms; if the thread is still alive then, Stop
                    // returns anyway.
                    if (waitForStop)
                        this.hdlThdProc.Join(STOP_WAIT_TIMEOUT);
                }
            }
            catch (System.Threading.ThreadAbortException err)
            {
                // When called on the worker itself, Abort raises ThreadAbortException here and it
                // goes on to the caller. Other errors are logged and dropped.
                throw err;
            }
            catch (Exception err)
            {
                CvLogger.RecordMessage(err, null, "{8A81A51A-8F39-47fe-B294-89B8833B0457}");
            }
        }

        #endregion

        #region Event Handling

        /// <summary>
        /// Handlers run on the thread that raises the event; derived Run decides when that is.
        /// </summary>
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
    }
}
