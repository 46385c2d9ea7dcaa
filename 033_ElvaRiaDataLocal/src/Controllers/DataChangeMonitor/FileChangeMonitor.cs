/*
 * Polls a file on a thread-pool timer and raises DataChanged once the file's stamp has stopped
 * changing between polls. StartMonitoring registers WaitForChangesOrCallback to run every
 * CheckIntervalMillisecond. Each run computes a stamp, either from the file's length and last
 * write time or from its whole contents, and compares it with lastChecksum. A new stamp is only
 * recorded; the same stamp seen again on the next run raises the event once. Handler registration
 * and start/stop share eventAccessToken, polling uses dataAccessToken, and Dispose unregisters the
 * wait before closing the wait object.
 */
using System;
using System.Linq;
using System.Threading;
using System.ComponentModel.Design;
using ElvaRiaPackageUtil;
using System.IO;

namespace ElvaRia.Data.Local.Controllers.DataChangeMonitor
{
    /// <summary>
    /// A component that monitors SqlLite file changes. Only use MD5
    /// to monitor the data change for now. 
    /// </summary>
    internal class FileChangeMonitor : IDisposable, IServiceProvider, IDataChangeMonitor
    {
        /// <summary>
        /// Set once Dispose has run its steps, so a second call does nothing.
        /// </summary>
        bool disposed = false;

        /// <summary>
        /// Set at the start of Dispose; from then on StartMonitoring and StopMonitoring throw.
        /// </summary>
        bool disposing = false;

        /// <summary>
        /// Framework reuseable provider of several basic service.
        /// </summary>
        ServiceContainer services = null;

        /// <summary>
        /// Lock to limit the visit on event handlers.
        /// </summary>
        Int32 eventAccessToken = 0;

        /// <summary>
        /// Lock to limit the execution of data polling.
        /// </summary>
        Int32 dataAccessToken = 0;

        /// <summary>
        /// Registered data change handlers.
        /// </summary>
        EventHandler<DataChangedEventArgs> handler = null;

        /// <summary>
        /// Handler to the monitor.
        /// </summary>
        RegisteredWaitHandle waitHandle = null;

        /// <summary>
        /// Handle event delegate.
        /// </summary>
        AutoResetEvent waitObject = null;

        /// <summary>
        /// Passed to the callback as its state argument, which the callback does not read.
        /// </summary>
        object state;

        /// <summary>
        /// Makes StartMonitoring and StopMonitoring idempotent, so repeated calls neither register
        /// a second wait nor unregister twice.
        /// </summary>
        bool monitoringStarted = false;

        /// <summary>
        /// True once the event has been raised for the current lastChecksum; a differing stamp
        /// resets it.
        /// </summary>
        bool changeConfirmed = false;

        /// <summary>
        /// Stamp from the latest poll, compared with the next one to tell whether the file is still
        /// changing.
        /// </summary>
        Guid lastChecksum = Guid.Empty;

        /// <summary>
        /// Read only when the wait is registered, so a new value takes effect after StopMonitoring
        /// and StartMonitoring.
        /// </summary>
        public int CheckIntervalMillisecond { get; set; }

        /// <summary>
        /// Read on each poll: true stamps length and write time, false reads the whole file.
        /// </summary>
        public bool EnableLightWeightAnalysis { get; set; }

        /// <summary>
        /// Read on each poll; a null, empty or missing path makes the poll return without touching
        /// the stored stamp.
        /// </summary>
        public string TargetFilePath { get; set; }

        /// <summary>
        /// Do dispose. 
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(Boolean disposing)
        {
            if (!disposed)
            {
                // Set before any teardown so that Start or Stop calls made from here on throw
                // instead of registering again.
                this.disposing = true;
                // Each step has its own try, so a failure in one still lets the rest run.
                try { StopMonitoringFileChange(); }
                catch { }

                try { ReleaseHandles(); }
                catch { }

                try { services.Dispose(); }
                catch { }

                disposed = true;
            }
        }

        #region Constructors and destructors 

        /// <summary>
        /// Constructor. 
        /// </summary>
        public FileChangeMonitor(IServiceProvider parentProvider)
        {
            //Init service provider.
            this.services = new ServiceContainer(parentProvider);
            //Init access token.
            this.eventAccessToken = 0;
            this.dataAccessToken = 0;
            //Init event handles & set.
            this.waitObject = new AutoResetEvent(false);
            //Init state.
            this.state = new object();
            //Init monitoring flag.
            monitoringStarted = false;
            changeConfirmed = false;
            lastChecksum = Guid.Empty;
            //Init polling provider.
            CheckIntervalMillisecond = 10000;
            // Defaults are 10000 ms between polls and the cheaper length-and-write-time stamp.
            EnableLightWeightAnalysis = true;
        }

        /// <summary>
        /// Destruct the whole instance. 
        /// </summary>
        ~FileChangeMonitor()
        {
            Dispose(false);
        }

        #endregion

        #region IServiceProvider members 

        /// <summary>
        /// Get service from internal repository.
        /// </summary>
        Object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
                return this.services.GetService(serviceType);

            return null;
        }

        #endregion

        #region IDataChangeMonitor members 

        event EventHandler<DataChangedEventArgs> IDataChangeMonitor.DataChanged
        {
            add
            {
                // Shares eventAccessToken with StartMonitoring and StopMonitoring, so handler
                // changes and start/stop go through the same token.
                try
                {
                    //Acquire exclusive access.
                    ThreadSafeAccessor
                        .AcquireAccess(ref this.eventAccessToken);
                    //Register handler.
                    this.handler += value;
                }
                finally
                {
                    //Release exclusive access.
                    ThreadSafeAccessor
                        .ReturnAccess(ref this.eventAccessToken);
                }
            }
            remove
            {
                try
                {
                    //Acquire exclusive access.
                    ThreadSafeAccessor
                        .AcquireAccess(ref this.eventAccessToken);
                    //Unregister handler.
                    this.handler -= value;
                }
                finally
                {
                    //Release exclusive access.
                    ThreadSafeAccessor
                        .ReturnAccess(ref this.eventAccessToken);
                }
            }
        }

        void IDataChangeMonitor.StartMonitoring()
        {
            try
            {
                //Acquire exclusive access.
                ThreadSafeAccessor
                    .AcquireAccess(ref this.eventAccessToken);
                //Check disposing.
                if (this.disposing)
                    throw new Exception("monitor is being disposed.");
                // Calls made while monitoring is already on are ignored.
                if (!monitoringStarted)
                {
                    StartMonitoringFileChange();
                    monitoringStarted = true;
                }
            }
            finally
            {
                //Release exclusive access.
                ThreadSafeAccessor
                    .ReturnAccess(ref this.eventAccessToken);
            }
        }

        void IDataChangeMonitor.StopMonitoring()
        {
            try
            {
                //Acquire exclusive access.
                ThreadSafeAccessor
                    .AcquireAccess(ref this.eventAccessToken);
                //Check disposing.
                if (this.disposing)
                    throw new Exception("monitor is being disposed.");
                if (monitoringStarted)
                {
                    StopMonitoringFileChange();
                    monitoringStarted = false;
                }
            }
            finally
            {
                //Release exclusive access.
                ThreadSafeAccessor
                    .ReturnAccess(ref this.eventAccessToken);
            }
        }

        #endregion

        #region Instance methods 

        private void OnDataChanged(DataChangedEventArgs e)
        {
            if (this.handler != null)
                this.handler(this, e);
        }

        private void StartMonitoringFileChange()
        {
            // With executeOnlyOnce set to false, the wait re-arms after every call, so the
            // callback repeats each CheckIntervalMillisecond until it is unregistered.
            waitHandle = ThreadPool.RegisterWaitForSingleObject(
                this.waitObject, WaitForChangesOrCallback,
                this.state, CheckIntervalMillisecond, false);
        }

        private void StopMonitoringFileChange()
        {
            if (waitHandle != null)
            {
                // Passing null means no handle is signalled when unregistration completes.
                waitHandle.Unregister(null);
                waitHandle = null;
            }
            // Cleared here too, so the flag is also reset when Dispose stops monitoring.
            monitoringStarted = false;
        }

        private void WaitForChangesOrCallback(object state, bool timeout)
        {
            //Exit if disposing or already called back.
            if (!ThreadSafeAccessor.AcquireAccess(ref this.dataAccessToken, 0))
                return;

            try
            {
                // Properties are copied into locals once, so the whole poll uses one path and one
                // mode.
                string dataFile = TargetFilePath;
                if (string.IsNullOrEmpty(dataFile) || !File.Exists(dataFile))
                    return;

                bool isLightWeight = EnableLightWeightAnalysis;

                Guid datasum = Guid.Empty;
                if (isLightWeight)
                {
                    datasum = GetDataStampLightWeight(dataFile);
                }
                else
                {
                    datasum = GetDataStamp(dataFile);
                }

                // Example with a 10000 ms interval: a write changes the stamp to T, and the next
                // poll stores T and clears changeConfirmed. If the poll 10 s later still sees T,
                // DataChanged fires with T. Later polls that see T do nothing until the stamp
                // changes again.
                if (datasum != lastChecksum)
                {   //Something changed, reset status.
                    changeConfirmed = false;
                    lastChecksum = datasum;
                }
                else
                {   //File seems not changed.
                    if (!changeConfirmed)
                    {   //Something changed, not confirmed yet.
                        changeConfirmed = true;
                        //Broadcast message.
                        Guid dataStamp = lastChecksum;
                        // Taken at confirmation time, one to two intervals after the write that
                        // produced the stamp.
                        DateTime stampTime = DateTime.UtcNow;
                        OnDataChanged(new DataChangedEventArgs
                        {
                            DataStamp = dataStamp,
                            StampTime = stampTime
                        });
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception from stamping or from a handler is written to the console and ends
                // this poll; the token is still returned below.
                System.Console.WriteLine(ex.ToString());
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref this.dataAccessToken);
            }
        }

        private Guid GetDataStamp(string filePath)
        {
            //Do md5 calc.
            using (CvCalculator calculator = new CvCalculator())
            {
                // Reads the whole file, so the cost grows with the file's size.
                return calculator.MD5CalcFileToGuid(filePath);
            }
        }

        private Guid GetDataStampLightWeight(string filePath)
        {
            //Do md5 calc on file length and last write time.
            using (var calculator = new CvCalculator())
            {
                var fi = new FileInfo(filePath);
                // Example: a 4096-byte file gives "4096|" followed by its write-time ticks. A
                // write that leaves both the length and the timestamp unchanged yields the same
                // stamp.
                string path_fi = string.Format("{0}|{1}", fi.Length, fi.LastWriteTimeUtc.Ticks);
                string md5sum = calculator.Md5CalcStr(path_fi);
                // new Guid(string) throws FormatException unless the hash text is in a Guid
                // format; the poll's catch then logs it.
                return new Guid(md5sum);
            }
        }

        private void ReleaseHandles()
        {
            if (waitObject != null)
            {
                // Runs after the wait has been unregistered in Dispose, so the registration no
                // longer uses the event when it is closed.
                waitObject.Close();
                waitObject = null;
            }
        }

        #endregion
    }
}
