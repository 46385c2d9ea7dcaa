/*
 * Creates a local sync report manager by passing the caller's service provider to its constructor,
 * building a new instance on each call.
 */
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Accelerate.Services;
using System;
using System.ComponentModel.Design;

namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
    public static class SyncReportManagerFactory
    {
        public static ISyncReportManager CreateLocalSyncReportManager(IServiceProvider parentProvider)
        {
            return new LocalSyncReportManager(parentProvider);
        }
    }
}
