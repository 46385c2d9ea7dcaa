/*
 * Describes a download into the cache: its numeric id, when it expires, and the URLs to fetch.
 */
using System;
using System.Collections.Generic;

namespace ElvaRia.LocalCache.Sockets.Models.Download
{
    public class DownloadToCacheRequest
    {
        public ulong Id { get;set; }

        public DateTimeOffset ExpiresOn { get; set; }

        public List<string> Urls { get; set; }
    }
}
