using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using ElvaRia.Common.Extensions;
using ElvaRia.Library.Api.Client;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    /// <summary>
    /// Tells the online service the outcome of Push-To records: one OnlineNotificationJob per
    /// record, run on the thread pool. A record stays pending from the moment its job is added
    /// until the job has completed; a job that failed keeps its record pending (the content was
    /// already acted on here) and is dropped when the same content is notified again.
    /// </summary>
    internal class OnlineNotificationManager : IDisposable, IServiceProvider
    {
        private bool disposed;
        private readonly ServiceContainer services;
        private readonly List<OnlineNotificationJob> _jobs = new List<OnlineNotificationJob>();

        public OnlineNotificationManager(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            return services == null ? null : services.GetService(serviceType);
        }

        /// <summary>
        /// Starts the job that reports action for the record's transactions. False for a record
        /// without a remote id, or once the manager is disposed.
        /// </summary>
        public bool AddNotificationJob(RecordContent record, PushToAction action, bool sendEmail)
        {
            if (disposed || record == null || string.IsNullOrWhiteSpace(record.RemoteId))
                return false;

            var job = new OnlineNotificationJob(this) { RecordDetail = record, NotificationType = action, SendEmail = sendEmail };
            job.ProcessCompleted += (sender, e) => RemoveJob((OnlineNotificationJob)sender);
            lock (_jobs)
            {
                foreach (var failed in _jobs.Where(j => j.Status == JobStatus.Error && IsJobFor(j, record.ProductType, record.RemoteId)).ToList())
                {
                    _jobs.Remove(failed);
                    failed.Dispose();
                }
                _jobs.Add(job);
            }
            job.Start();
            return true;
        }

        public bool IsContentPendingForNotification(ProductTypes productType, string id)
        {
            return IsContentPendingForNotification((int)productType, id);
        }

        /// <summary>
        /// True while a job for the content (by remote id or tracking code) has not completed.
        /// </summary>
        public bool IsContentPendingForNotification(int productType, string id)
        {
            if (string.IsNullOrWhiteSpace(id))
                return false;
            lock (_jobs)
                return _jobs.Any(j => IsJobFor(j, productType, id));
        }

        private static bool IsJobFor(OnlineNotificationJob job, int productType, string id)
        {
            var record = job.RecordDetail;
            return record.ProductType == productType
                && (string.Equals(record.RemoteId, id, StringComparison.OrdinalIgnoreCase) || string.Equals(record.TrackingCode, id, StringComparison.OrdinalIgnoreCase));
        }

        private void RemoveJob(OnlineNotificationJob job)
        {
            lock (_jobs)
                _jobs.Remove(job);
            job.Dispose();
        }

        public void Dispose()
        {
            if (disposed)
                return;
            disposed = true;
            List<OnlineNotificationJob> jobs;
            lock (_jobs)
            {
                jobs = _jobs.ToList();
                _jobs.Clear();
            }
            foreach (var job in jobs)
                job.Dispose();
            services.Dispose();
        }
    }
}
