/*
 * Contract for queuing URIs into the cache under a download id and expiry, and cancelling one
 * URI's download.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Common.Abstractions.Services
{
    public interface ICachePopulatorService
    {
        void AddToCache(IList<Uri> uris, DateTimeOffset expireTime, ulong downloadId);

        Task<bool> CancelDownloadAsync(Uri uri);
    }
}
