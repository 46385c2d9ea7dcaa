using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.Eventer.Handler;
using ElvaRia.LocalCache.Caching;
using ElvaRia.LocalCache.Common.Abstractions.Services;
using ElvaRia.LocalCache.Common.Events.File;
using ElvaRia.LocalCache.JobProcessing;
using ElvaRia.LocalCache.Sockets.Abstractions;
using ElvaRia.LocalCache.Sockets.Models.Download;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Services
{
    /// <summary>
    /// Fills the cache on the cloud's "downloadtocache" request: the URLs are queued as one job on
    /// the "download" queue (run one job at a time, inside the download window); each file is read
    /// through the cache and pinned until the expiry time, and the progress and the final status
    /// are sent to the cloud. A download stops when its URL is invalidated or its cache item deleted.
    /// </summary>
    public class CachePopulatorService : ICachePopulatorService, IEventHandler<FileDeleteEvent>
    {
        public const string DownloadQueue = "download";

        private readonly IJobService _jobService;
        private readonly ICacheService _cacheService;
        private readonly IServerMessageSender _serverMessageSender;
        private readonly ILogger<CachePopulatorService> _logger;
        private readonly ConcurrentDictionary<Uri, Download> _downloads = new ConcurrentDictionary<Uri, Download>();
        private readonly ConcurrentDictionary<Guid, Download> _downloadItems = new ConcurrentDictionary<Guid, Download>();

        public CachePopulatorService(IJobService jobService, ICacheService cacheService,
            IServerMessageSender serverMessageSender, ILogger<CachePopulatorService> logger)
        {
            _jobService = jobService;
            _cacheService = cacheService;
            _serverMessageSender = serverMessageSender;
            _logger = logger;
        }

        public void AddToCache(IList<Uri> uris, DateTimeOffset expireTime, ulong downloadId)
        {
            var urls = new List<Uri>(uris);
            _jobService.Enqueue<CachePopulatorService>(s => s.DownloadAsync(urls, expireTime, downloadId, null), DownloadQueue);
        }

        /// <summary>
        /// The "download" job. Progress is the percentage of the URLs done; the status is COMPLETED,
        /// ERROR when a file failed, CANCELLED when one was stopped, EXPIRED when the job starts
        /// after the expiry time. A shutdown of the job processor leaves the job to run again.
        /// </summary>
        public async Task DownloadAsync(List<Uri> uris, DateTimeOffset expireTime, ulong downloadId, IJobCancellationToken cancellationToken)
        {
            var status = DownloadStatus.COMPLETED;
            if (expireTime <= DateTimeOffset.UtcNow)
            {
                _logger.LogWarning("Download {DownloadId} expired before it started", downloadId);
                await _serverMessageSender.SendDownloadStatus(downloadId, DownloadStatus.EXPIRED, expireTime).ConfigureAwait(false);
                return;
            }

            for (var i = 0; i < uris.Count; i++)
            {
                cancellationToken?.ThrowIfCancellationRequested();
                var result = await DownloadFileAsync(uris[i], expireTime, cancellationToken?.Token ?? CancellationToken.None).ConfigureAwait(false);
                if (result == DownloadStatus.CANCELLED)
                {
                    cancellationToken?.ThrowIfCancellationRequested();
                    status = DownloadStatus.CANCELLED;
                }
                else if (result == DownloadStatus.ERROR && status == DownloadStatus.COMPLETED)
                {
                    status = DownloadStatus.ERROR;
                }

                await _serverMessageSender.SendDownloadProgress(downloadId, (i + 1) * 100 / uris.Count, expireTime).ConfigureAwait(false);
            }

            _logger.LogInformation("Download {DownloadId} finished: {Status}", downloadId, status);
            await _serverMessageSender.SendDownloadStatus(downloadId, status, expireTime).ConfigureAwait(false);
        }

        /// <summary>
        /// Stops the download of the URL and waits until it has stopped; false when none was running.
        /// </summary>
        public async Task<bool> CancelDownloadAsync(Uri uri)
        {
            if (!_downloads.TryGetValue(uri, out var download))
            {
                return false;
            }

            download.Cancel();
            await download.Finished.Task.ConfigureAwait(false);
            return true;
        }

        public Task HandleEventAsync(FileDeleteEvent evt)
        {
            if (_downloadItems.TryGetValue(evt.CacheItemId, out var download))
            {
                _logger.LogInformation("Cache item {CacheItemId} deleted while downloading", evt.CacheItemId);
                download.Cancel();
            }

            return Task.CompletedTask;
        }

        private async Task<DownloadStatus> DownloadFileAsync(Uri uri, DateTimeOffset expireTime, CancellationToken jobToken)
        {
            var download = new Download(CancellationTokenSource.CreateLinkedTokenSource(jobToken));
            _downloads[uri] = download;
            var itemId = Guid.Empty;
            try
            {
                var file = await _cacheService.RequestFile(uri, download.Cancellation.Token).ConfigureAwait(false);
                using (var stream = file.Stream)
                {
                    if (_cacheService.TryGetCachedObjectId(uri, out itemId))
                    {
                        _downloadItems[itemId] = download;
                    }

                    await stream.CopyToAsync(Stream.Null, 81920, download.Cancellation.Token).ConfigureAwait(false);
                }

                if (itemId == Guid.Empty && !_cacheService.TryGetCachedObjectId(uri, out itemId))
                {
                    _logger.LogWarning("{Url} could not be kept in the cache", uri);
                    return DownloadStatus.ERROR;
                }

                await _cacheService.SetObjectPermanent(itemId, expireTime).ConfigureAwait(false);
                return DownloadStatus.COMPLETED;
            }
            catch (OperationCanceledException)
            {
                _logger.LogInformation("Download of {Url} cancelled", uri);
                return DownloadStatus.CANCELLED;
            }
            catch (Exception e)
            {
                _logger.LogError(e, "Failed to download {Url} to the cache", uri);
                return DownloadStatus.ERROR;
            }
            finally
            {
                _downloads.TryRemove(uri, out _);
                _downloadItems.TryRemove(itemId, out _);
                download.Cancellation.Dispose();
                download.Finished.TrySetResult(true);
            }
        }

        private sealed class Download
        {
            public Download(CancellationTokenSource cancellation)
            {
                Cancellation = cancellation;
            }

            public CancellationTokenSource Cancellation { get; }
            public TaskCompletionSource<bool> Finished { get; } = new TaskCompletionSource<bool>();

            public void Cancel()
            {
                try
                {
                    Cancellation.Cancel();
                }
                catch (ObjectDisposedException)
                {
                    // The download has just finished.
                }
            }
        }
    }
}
