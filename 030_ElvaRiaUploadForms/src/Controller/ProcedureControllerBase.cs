/*
 * Provides the threading, event and service plumbing for a procedure whose work is done by an
 * overridable Run method. Start stops any earlier run, then runs Run on a new thread. Stop aborts
 * it and waits up to a minute, while Abort and Dispose abort without waiting. Services come from a
 * ServiceContainer chained to the provider given at construction, so lookups fall through to the
 * parent. Subclasses report progress by raising the started, aborted and finished events.
 */
using System;
using System.Linq;
using System.Threading;
using ElvaRia.Upload.Components;
using System.Windows.Forms;
using ElvaRia.Upload.Components.Controller;
using System.ComponentModel.Design;
using ElvaRia.Upload.Forms.Interface;
using ElvaRia.Upload.Forms.Controller.Database;
using cv = ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms.Models;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Forms.Controller
{
    class ProcedureControllerBase : IProcedureController, IDisposable, IRecordController, IServiceProvider
    {
        private bool disposed;
        protected ServiceContainer services;
        /// <summary>
        /// Maximum time, in milliseconds, that Stop waits for an aborted thread to end.
        /// </summary>
        private const int STOP_WAIT_TIMEOUT = 60 * 1000;

        public event EventHandler ProcedureStarted;
        public event EventHandler ProcedureAborted;
        public event EventHandler ProcedureFinished;

        /// <summary>
        /// Handlers run on whichever thread raises the event, which is the worker thread when
        /// called from Run.
        /// </summary>
        protected virtual void OnProcedureStarted(EventArgs e)
        {
            if (this.ProcedureStarted != null)
            {
                this.ProcedureStarted(this, e);
            }
        }

        protected virtual void OnProcedureAborted(EventArgs e)
        {
            if (this.ProcedureAborted != null)
            {
                this.ProcedureAborted(this, e);
            }
        }

        protected virtual void OnProcedureFinished(EventArgs e)
        {
            if (this.ProcedureFinished != null)
            {
                this.ProcedureFinished(this, e);
            }
        }

        private Thread hdlThdProc;

        public void Start(object parameter)
        {
            try
            {
                // Only one worker per controller: a still-running previous thread is aborted and
                // waited for before the new one is created.
                this.Stop();

                this.hdlThdProc = new Thread(Run);
                this.hdlThdProc.Start();
            }
            catch (System.Threading.ThreadAbortException ex) { throw ex; }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.CvLogger.RecordMessage(ex, null, "{EE755215-4DD5-43AB-8265-351E0E6AD10F}");
                throw ex;
            }
        }

        public void Abort()
        {
            this.Stop(false);
        }

        public void Stop()
        {
            this.Stop(true);
        }

        private void Stop(bool waitForStop)
        {
            try
            {
                // A thread counts as live unless its state has the Stopped or Aborted bit set, the
                // same test Running uses. An unstarted or finished thread is left alone.
                if (this.hdlThdProc != null && (this.hdlThdProc.ThreadState & (ThreadState.Stopped | ThreadState.Aborted)) == 0)
                {
                    this.hdlThdProc.Abort();
                    if (waitForStop)
                    {
                        // The join is bounded, so Stop returns after STOP_WAIT_TIMEOUT even if the
                        // thread has not yet ended.
                        this.hdlThdProc.Join(STOP_WAIT_TIMEOUT);
                    }
                }
            }
            catch (System.Threading.ThreadAbortException ex) { throw ex; }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.CvLogger.RecordMessage(ex, null, "{B142F442-E4E4-41db-878A-32B790F54FB3}");
            }
        }

        [Obsolete("Should use ProcessorContext to storget the LinkType.")]
        public cv.Data.LinkType MainLinkType { get; set; }

        public RecordDetails RecordInfo { get; set; }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposed flag makes repeated calls a no-op.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (this.disposed == false)
            {
                // Aborts without waiting, so disposal does not block on the worker.
                this.Abort();
                this.disposed = true;
            }
        }

        /// <summary>
        /// Returns null when the container is absent. Otherwise the ServiceContainer looks first at
        /// its own services and then at the parent provider.
        /// </summary>
        public object GetService(Type serviceType)
        {
            if (services != null)
            {
                return this.services.GetService(serviceType);
            }
            return null;
        }


        public virtual ProcessResult Result { get; protected set; }
        /// <summary>
        /// get a value indicating whether the current thread is running.
        /// </summary>
        public bool Running
        {
            get
            {
                if (this.hdlThdProc != null && (this.hdlThdProc.ThreadState & (ThreadState.Stopped | ThreadState.Aborted)) == 0)
                {
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Creates the container and a fresh ProcessResult, which Run implementations reset and
        /// fill in.
        /// </summary>
        public ProcedureControllerBase(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.Result = new ProcessResult();
        }

        /// <summary>
        /// The base implementation does nothing, so a thread started on this class ends at once.
        /// </summary>
        protected virtual void Run() { }
    }
}
