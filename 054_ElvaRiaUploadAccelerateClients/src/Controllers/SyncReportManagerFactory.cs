using System;
using System.Collections.Generic;
using System.Linq;

using ElvaRia.Upload.Accelerate.DataContracts;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers
{
    public static class SyncReportManagerFactory
    {
        /// <summary>
        /// Creates a sync report manager over the sync report service of the COSA host.
        /// </summary>
        public static ISyncReportManager CreateRemoteSyncReportManager(IServiceProvider parentProvider, Uri hostUri)
        {
            return new RemoteSyncReportManager(parentProvider, hostUri);
        }
    }

    /// <summary>
    /// The sync reports kept by the COSA host. The host answers null lists and -1 when it fails.
    /// </summary>
    internal class RemoteSyncReportManager : RemoteHostClient, ISyncReportManager
    {
        public RemoteSyncReportManager(IServiceProvider parentProvider, Uri hostUri)
            : base(parentProvider, hostUri)
        {
        }

        void ISyncReportManager.SaveReport(SyncReport report)
        {
            using (var proxy = new AcceleratorSyncReportServiceClientProxy(this, hostUri))
            {
                proxy.SaveReport(report);
            }
        }

        List<SyncReport> ISyncReportManager.GetReports(int recordId)
        {
            using (var proxy = new AcceleratorSyncReportServiceClientProxy(this, hostUri))
            {
                SyncReport[] reports = proxy.GetReports(recordId);
                return reports == null ? null : reports.ToList();
            }
        }

        List<int> ISyncReportManager.GetCompletedRecords()
        {
            using (var proxy = new AcceleratorSyncReportServiceClientProxy(this, hostUri))
            {
                int[] records = proxy.GetCompletedRecords();
                return records == null ? null : records.ToList();
            }
        }

        int ISyncReportManager.GetNumberOfCompletedRecords()
        {
            using (var proxy = new AcceleratorSyncReportServiceClientProxy(this, hostUri))
            {
                return proxy.GetNumberOfCompletedRecords();
            }
        }
    }
}
