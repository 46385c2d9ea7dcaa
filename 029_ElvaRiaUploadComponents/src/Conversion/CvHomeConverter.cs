using System;

using System.Threading;


namespace ElvaRia.Upload.Components.Conversion
{
    /// <summary>
    /// Support lock
    /// </summary>
    public abstract class CvHomeConverter:CvConverter
    {
        /// <summary>
        /// Lock to ensure the new lock won't interrupt older lock
        /// </summary>
        private int intProgressLock;
        /// <summary>
        /// Last update of the progress
        /// </summary>
        private long lngLastUpdate;
        /// <summary>
        /// The stamp of the newest update
        /// </summary>
        private string strUpdateStamp;
        /// <summary>
        /// Conversion Progress
        /// </summary>
        public abstract double Progress { get; }
        /// <summary>
        /// If the conversion is in any pre process
        /// </summary>
        public abstract bool IsPreProcessCompleted { get; }
        /// <summary>
        /// Last Update time stamp
        /// </summary>
        public long LastUpdateTimeStamp
        {
            get
            {
                return this.lngLastUpdate;
            }
            set
            {
                this.lngLastUpdate = value;
            }
        }
        /// <summary>
        /// Conversion profile for video conversion
        /// </summary>
        public string ConversionProfile { get; set; }
        /// <summary>
        /// Constructor
        /// </summary>
        public CvHomeConverter()
        {
            //
            //Initialize
            //
            this.intProgressLock = 0;
            this.lngLastUpdate = DateTime.Now.Ticks - 60L * 1000 * 10000;
            this.strUpdateStamp = null;
        }
        /// <summary>
        /// Start to update the progress
        /// </summary>
        /// <returns>if success - updating stamp; else - null</returns>
        public string BeginProgressUpdate()
        {
            string strStamp = null;
            try
            {
                //
                //Lock
                //Effect only when the intProgressLock is 0
                //
                if (Interlocked.CompareExchange(ref this.intProgressLock, 1, 0) == 0)
                {
                    //The format of the stamp is the GUID
                    this.strUpdateStamp = System.Guid.NewGuid().ToString();
                    strStamp = this.strUpdateStamp;
                }

                return strStamp;
            }
            catch (ThreadAbortException thread_abort_ex)
            {
                throw thread_abort_ex;
            }
            catch (Exception ex)
            {
                //
                //Record Exception
                //
                CvLogger.RecordMessage(ex, null, "{6F236371-4E11-4327-AC23-B6D50C2C1540}");
                return null;
            }
        }
        /// <summary>
        /// End to update the progress
        /// </summary>
        /// <param name="lpStrUpdateStamp">The stamp previously assigned</param>
        public void EndProgressUpdate(string lpStrUpdateStamp)
        {
            try
            {
                //
                //Unlock
                //
                if (lpStrUpdateStamp != null && string.Compare(lpStrUpdateStamp, this.strUpdateStamp) == 0)
                {
                    Interlocked.Exchange(ref this.intProgressLock, 0);
                }
            }
            catch (ThreadAbortException thread_abort_ex)
            {
                throw thread_abort_ex;
            }
            catch (Exception ex)
            {
                //
                //Record Exception
                //
                CvLogger.RecordMessage(ex, null, "{C9D975F7-A02C-4fd4-930E-469060E7724E}");
            }
        }
    }
}
