using System;

using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller;
using ElvaRiaPackageUtil.Log;


namespace CaptureAndConvertUtility
{
    /// <summary>
    /// Abstract CvProcessor Class. Called as "Processor".
    /// </summary>
    internal abstract class CvProcessor : IProcedureController
    {
        #region Constructor
        public CvProcessor()
        {
            this.Disposed = false;
        }
        #endregion


        #region Destructor
        /// <summary>
        /// The finalizer path passes false, so an override must not touch other managed objects
        /// when blDisposing is false.
        /// </summary>
        ~CvProcessor()
        {
            this.Dispose(false);
        }
        #endregion


        #region Implements Interface
        #region IDisposable
        /// <summary>
        /// Subclasses override Dispose(bool) rather than this method, so the finalizer is
        /// suppressed after any explicit dispose.
        /// </summary>
        public virtual void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion


        #region IProcedureController
        // Start calling "Controller" and execute the primary function given by different class.
        public abstract void Start(object parameter);
        // Stop calling "Controller" and stop the primary function given by different class.
        public abstract void Stop();
        // Abort the "Controller" and primary function given by different class..
        public abstract void Abort();
        // Wait for Controller Finishing.
        public abstract void WaitForFinish();

        // Method Event
        public event EventHandler ProcedureStarted;
        public event EventHandler ProcedureAborted;
        public event EventHandler ProcedureFinished;
        #endregion
        #endregion


        #region Implements Method
        // Disposed property represents if current object is disposed. Setter should not be public. 
        public bool Disposed { get; protected set; }

        /// <summary>
        /// Only sets the flag, and repeat calls do nothing. An override should release its own
        /// resources and then call this base so that Disposed stays accurate.
        /// </summary>
        protected virtual void Dispose(bool blDisposing)
        {
            if (!this.Disposed)
            {
                this.Disposed = true;
            }
        }

        #region Raise Event
        /// <summary>
        /// The raise helpers are virtual so a subclass can intercept them. With no subscribers they
        /// do nothing.
        /// </summary>
        protected virtual void OnProcedureStarted(EventArgs e)
        {
            if (null != this.ProcedureStarted)
            {
                ProcedureStarted(this, e);
            }
        }
        protected virtual void OnProcedureAborted(EventArgs e)
        {
            if (null != this.ProcedureAborted)
            {
                ProcedureAborted(this, e);
            }
        }
        protected virtual void OnProcedureFinished(EventArgs e)
        {
            if (null != this.ProcedureFinished)
            {
                ProcedureFinished(this, e);
            }
        }
        #endregion
        #endregion
    }

    /// <summary>
    /// The useful constant strings using. The error meessage which isn't for user use only..
    /// </summary>
    internal class CacConstants
    {
        #region Constant
        /// <summary>
        /// The minium wait time span while waiting for the thread.
        /// </summary>
        public const int THREAD_WAIT_TIME_MIN = 100;

        /// <summary>
        /// The normal wait time span while waiting for the thread.
        /// </summary>
        public const int THREAD_WAIT_TIME_NORMAL = 2000;

        /// <summary>
        /// The maximum wait time span while waiting for the thread.
        /// </summary>
        public const int THREAD_WAIT_TIME_MAX = 4000;

        /// <summary>
        /// The timeout of the home web service.
        /// </summary>
        public const int HOME_WEB_SERVICE_TIMEOUT = 300000;
		
		/// <summary>
		/// Working directory of the upload service under the temp folder.
		/// </summary>
        public const string HOME_SERVICE_WORKING_DIR = @"ElvaRia\ElvaRia Online\Upload Service\";
        #endregion
    }

    /// <summary>
    /// The log manager for editor + conversion program
    /// </summary>
    public class CvLog : LoggerManager<CvLogger>
    {
        #region Constructor
        /// <summary>
        /// Runs once before CvLog is first used, so the category is set before InitializeLogger.
        /// The value is stored on the shared generic base LoggerManager&lt;CvLogger&gt;, so every
        /// user of that type sees it.
        /// </summary>
        static CvLog()
        {
            LoggerManager<CvLogger>.CategoryName = "CaptureAndConvert";
        }


        public CvLog()
            : base()
        {
        }
        #endregion
    }
}
