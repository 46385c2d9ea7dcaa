/*
 * Runs a derived class's task through BeginProcessTask, one run at a time, either on the caller's
 * thread or on a thread pool thread. It raises started, then completed or aborted (carrying the
 * exception), and signals WaitForFinish callers when the run ends. The running counter is the
 * guard that makes a second Start a no-op until Run clears it. Stop only forwards to the derived
 * EndProcessTask, which has to make BeginProcessTask return.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Threading;

namespace ElvaRia.Upload.Components.Controller
{
    /// <summary>
    /// Base class for a process controller in a thread pool
    /// </summary>
    public abstract class ProcessControllerInThreadPool : IDisposable, IServiceProvider
    {
        /// <summary>
        /// Container for services
        /// </summary>
        protected ServiceContainer services;

        private bool disposed;
        /// <summary>
        /// 0 when idle, 1 from a successful Start until the end of Run. It is an int so Interlocked
        /// can test and set it in one step.
        /// </summary>
        private int running;
        /// <summary>
        /// Reset at the start of each run and set at the end. Being auto-reset, each Set releases
        /// only one waiter.
        /// </summary>
        private AutoResetEvent finishSignal;

                #region Abbstract methods for derived class to implement

        /// <summary>
        /// Method to creating new thread
        /// </summary>
        protected abstract void BeginProcessTask();

        /// <summary>
        /// Method to stopping the thread
        /// </summary>
        protected abstract void EndProcessTask();

        #endregion

        #region IDisposable and IServiceProvider Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Implementing the dispose pattern
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            // Stop runs even from the finalizer, where disposing is false. Each step has its own
            // try so that a failure in one does not skip the others.
            if (!this.disposed)
            {
                try
                {
                    this.Stop();
                }
                catch { }

                try
                {
                    this.services.Dispose();
                }
                catch { }

                try
                {
                    this.finishSignal.Close();
                }
                catch { }

                this.disposed = true;
            }
        }

        public object GetService(Type serviceType)
        {
            if (this.services != null)
                return this.services.GetService(serviceType);
            else
                return null;
        }
        #endregion

        /// <summary>
        /// True if the process is running
        /// </summary>
        public bool Running
        {
            get
            {
                return this.running > 0;
            }
        }

        /// <summary>
        /// Raised on whichever thread executes Run, which is a pool thread when Start was called
        /// with sync false.
        /// </summary>
        public event EventHandler ProcessStarted;
        public event EventHandler ProcessCompleted;
        public event EventHandler<ProcessAbortedEventArgs> ProcessAborted;

        protected virtual void OnProcessStarted(EventArgs e)
        {
            EventHandler handler = this.ProcessStarted;
            if (handler != null)
                handler(this, e);
        }

        protected virtual void OnProcessCompleted(EventArgs e)
        {
            EventHandler handler = this.ProcessCompleted;
            if (handler != null)
                handler(this, e);
        }

        protected virtual void OnProcessAborted(ProcessAbortedEventArgs e)
        {
            EventHandler<ProcessAbortedEventArgs> handler = this.ProcessAborted;
            if (handler != null)
                handler(this, e);
        }

        public ProcessControllerInThreadPool(IServiceProvider parentProvider)
        {
            this.running = 0;
            this.finishSignal = new AutoResetEvent(false);
            // Chained to the parent provider, so lookups not found here fall through to it.
            // Derived classes use the protected field to add services.
            this.services = new ServiceContainer(parentProvider);
        }

        ~ProcessControllerInThreadPool()
        {
            // Disposing false still reaches Stop, so EndProcessTask may run during finalization.
            this.Dispose(false);
        }

        #region Process Controlling
        public void Start(bool sync = false)
        {
            // When running is 0, the compare sets it to 1 and returns 0, and the run proceeds.
            // When it is already 1, the call returns 1 and Start exits without raising any event.
            if (Interlocked.CompareExchange(ref this.running, 1, 0) != 0)
                return;

            try
            {
                // Clears any Set left over from an earlier run, so a WaitForFinish that follows
                // does not return at once.
                this.finishSignal.Reset();
            }
            catch { }

            // With sync true, Start returns only after Run has raised its completed or aborted
            // event.
            if (sync)
            {
                this.Run();
            }
            else
            {
                ThreadPool.QueueUserWorkItem((proc) =>
                {
                    this.Run();
                });
            }
        }

        public void Stop()
        {
            this.EndProcessTask();
        }

        /// <summary>
        /// Wait until the process stopped
        /// </summary>
        /// <param name="timeout"></param>
        public void WaitForFinish(int timeout)
        {
            if (this.Running)
            {
                try
                {
                    // The WaitOne result is ignored, so a timeout looks the same as a finish.
                    // Check Running afterwards. Since running is cleared before the Set, a caller
                    // that sees Running false skips the wait.
                    this.finishSignal.WaitOne(timeout);
                }
                catch { }
            }
        }

        #endregion

        #region Core

        private void Run()
        {
            Exception err = null;

            try
            {
                //firing started event
                this.finishSignal.Reset();

                // An exception thrown by a started handler is caught like a task failure and
                // reported as aborted.
                this.OnProcessStarted(EventArgs.Empty);
                //run actual task
                this.BeginProcessTask();
            }
            catch (Exception ex)
            {
                // Completed and aborted handlers run while running is still 1, so a Start called
                // from inside them returns without effect.
                err = ex;
            }
            finally
            {
                //check if it succeed
                if (err == null)
                {
                    //fire success event
                    this.OnProcessCompleted(EventArgs.Empty);
                }
                else
                {
                    //fire error event
                    this.OnProcessAborted(new ProcessAbortedEventArgs()
                    {
                        Exception = err
                    });
                }

                //complete, wait for next request
                Interlocked.Exchange(ref this.running, 0);

                // The Set is skipped after disposal because Dispose may already have closed the
                // event.
                try
                {
                    //notify it has completed, of course...in case some other guys are waiting
                    if (!this.disposed)
                        this.finishSignal.Set();
                }
                catch { }
            }
        }

        #endregion
    }
}
