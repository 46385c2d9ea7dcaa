/*
 * Stores and queries sync reports through an ISyncReportManager that is resolved from
 * ServerServiceProvider.Services on each call. Every operation logs exceptions and returns a
 * fallback rather than a fault: nothing for SaveReport, null for the two list queries and -1 for
 * the count.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;

using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Services
{
    [ServiceBehavior(
         InstanceContextMode = InstanceContextMode.Single,
         ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class LocalSyncReportService :
        IAcceleratorSyncReportService
    {
        #region Public Methods

        void IAcceleratorSyncReportService.SaveReport(SyncReport report)
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var manager =
                    serviceProvider.GetService<ISyncReportManager>();

                // A failed save is only logged, and the caller gets no sign that the report was
                // not stored.
                manager.SaveReport(report);
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{9D74A863-CF38-4CF5-90FA-9BCCDE16A17A}");
            }
        }

        List<SyncReport> IAcceleratorSyncReportService.GetReports(int recordId)
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var manager =
                    serviceProvider.GetService<ISyncReportManager>();

                List<SyncReport> reports = manager.GetReports(recordId);

                return reports;
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{C742A8F1-AE5B-4B72-A27D-E304FF0D550D}");
                // On failure the list is null, so callers must check for null before iterating.
                return null;
            }
        }

        int IAcceleratorSyncReportService.GetNumberOfCompletedRecords()
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var manager =
                    serviceProvider.GetService<ISyncReportManager>();

                int count = manager.GetNumberOfCompletedRecords();

                return count;
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{621596B7-CA1B-4499-8D6F-2A18A69FFADA}");
                // A return of -1 marks failure, which keeps it separate from a count of zero.
                return -1;
            }
        }

        List<int> IAcceleratorSyncReportService.GetCompletedRecords()
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var manager =
                    serviceProvider.GetService<ISyncReportManager>();

                List<int> records = manager.GetCompletedRecords();

                return records;
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{972DDD5A-BEAA-468F-BE71-98CEFE7FCAEC}");
                // On failure this returns null, as GetReports does.
                return null;
            }
        }

        #endregion
    }
}
