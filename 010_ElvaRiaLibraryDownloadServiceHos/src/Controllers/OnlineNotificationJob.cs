/*
 * Sends one online notification for a push-to record as a job of the thread-pool process
 * controller it derives from. BeginProcessTask checks RecordDetail and calls NotifyOnline. If that
 * fails, it waits ten seconds and tries once more, throwing if the retry also fails. _stopping,
 * set by EndProcessTask, is checked around the wait so a stop raises OperationCanceledException
 * instead. The abort and completion handlers record the outcome in Status, and the abort handler
 * also stamps ErrorTime and logs.
 */
using System;
using System.Linq;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Library.Api.Client;
using ElvaRia.Common.Extensions;
using ElvaRia.Upload.Components.Net;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    internal class OnlineNotificationJob : ProcessControllerInThreadPool
    {
        #region Implementation of IDisposable

        private bool disposed = false;

        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
                disposed = true;
            }

            base.Dispose(disposing);
        }

        #endregion

        private Guid _jobId = Guid.Empty;
        /// <summary>
        /// Both flags are volatile, so a write from another thread is seen by the task without a
        /// lock.
        /// </summary>
        private volatile JobStatus _status;
        private volatile bool _stopping;
        private IWriter _logWriter;

        #region Properties

        public bool SendEmail { get; set; }

        public PushToAction NotificationType { get; set; }

        public RecordContent RecordDetail { get; set; }

        public DateTime ErrorTime { get; set; }

        public JobStatus Status
        {
            get { return _status; }
            set
            {
                if (_status != value)
                    _status = value;
            }
        }
        #endregion

        public OnlineNotificationJob(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            _jobId = Guid.NewGuid();
            _logWriter = this.GetService<IWriter>();
        }

        ~OnlineNotificationJob()
        {
            Dispose(false);
        }

        /// <summary>
        /// Returns true on success and also when the record has no transactions, so that case is
        /// logged but not retried. It returns false when the service is missing, the product type
        /// is unsupported or a call throws.
        /// </summary>
        private bool NotifyOnline()
        {
            bool result = false;
            try
            {
                var productType = (ProductTypes)RecordDetail.ProductType;
                var transactions = RecordDetail.Transactions == null ? null : RecordDetail.Transactions.Select(trans => trans.TransactionId);
                if (transactions == null)
                {
                    if (_logWriter != null)
                        _logWriter.Write(null, string.Format("No transaction is available for the content - {0}", RecordDetail.Title), "{D90B44A4-4512-452A-9421-148F6C73CDCE}");

                    return true;
                }

                switch (productType)
                {
                    case ProductTypes.LectureApp:
                    case ProductTypes.DigitalService:
                    case ProductTypes.CloudService:
                        var svcByTracking = this.GetService<IOnlineCommonService>();
                        if (svcByTracking != null)
                        {
                            // Removal actions delete the transactions first. NotifyPusher runs for
                            // every action, and its value replaces the delete result as the
                            // method's outcome.
                            if (NotificationType == PushToAction.RemoveOrDeleteCourt)
                                result = svcByTracking.DeleteTransactions(transactions.ToList());

                            result = svcByTracking.NotifyPusher(transactions.ToList(), NotificationType, SendEmail);
                        }
                        else
                        {
                            if (_logWriter != null)
                                _logWriter.Write(null, string.Format("Unable to get an instance of online transaction service for the content - {0}", RecordDetail.Title), "{C70E9359-3AC4-4DF0-BBD7-31BA25EFDAFB}");
                        }
                        break;

                    default:
                        if (_logWriter != null)
                            _logWriter.Write(null, string.Format("Unknown product type for the content - {0}", RecordDetail.Title), "{78937005-8BCB-4930-BFDB-8A73A86B5E35}");
                        break;
                }
            }
            catch (Exception ex)
            {
                if (_logWriter != null)
                    _logWriter.Write(ex, string.Format("Fail to notify online for the content - {0}", RecordDetail.Title), "{0BF385CD-A1D3-4C08-B221-B78121166D0F}");
            }

            return result;
        }

        #region Overrid Methods

        protected override void BeginProcessTask()
        {
            if (RecordDetail == null)
                throw new Exception("No Push-To content detail is found.");
            if (string.IsNullOrWhiteSpace(RecordDetail.RemoteId))
                throw new Exception("No remote id is found.");

            if (_stopping)
                throw new OperationCanceledException();

            // One retry follows a fixed 10000 ms sleep; if the second attempt also fails, the
            // method throws.
            if (!NotifyOnline())
            {
                if (_stopping)
                    throw new OperationCanceledException();

                System.Threading.Thread.Sleep(10000);

                if (_stopping)
                    throw new OperationCanceledException();

                if (!NotifyOnline())
                    throw new Exception("Unable to notify online.");
            }
        }

        protected override void EndProcessTask()
        {
            _stopping = true;
        }

        protected override void OnProcessStarted(EventArgs e)
        {
            // Sets the process-wide default proxy from the current settings, which affects every
            // WebRequest in the process, not just this job.
            System.Net.WebRequest.DefaultWebProxy = ProxyUtil.GetCurrentProxySettings();
        }

        protected override void OnProcessAborted(ProcessAbortedEventArgs e)
        {
            // ErrorTime is stamped in local time.
            _status = JobStatus.Error;
            ErrorTime = DateTime.Now;

            base.OnProcessAborted(e);
            
            if (_logWriter != null)
            {
                // Falls back to a generic message when RecordDetail is null, one of the cases in
                // which BeginProcessTask throws.
                _logWriter.Write(null, RecordDetail == null ? "Unable to notify online: no Push-To content detail is found." : string.Format("Unable to notify online for {0} content: {1}", System.Enum.GetName(typeof(ProductTypes), RecordDetail.ProductType), RecordDetail.RemoteId), "{DD0364AC-D150-46F9-ADE9-47AB53DEDAF8}");
            }
        }

        protected override void OnProcessCompleted(EventArgs e)
        {
            _status = JobStatus.Completed;
        }

        #endregion
    }
}
