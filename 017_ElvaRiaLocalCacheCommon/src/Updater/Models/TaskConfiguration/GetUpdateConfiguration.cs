/*
 * Settings for a download task: source URL, expected checksum and a receiver for progress reports.
 */
using System;

namespace ElvaRia.LocalCache.Common.Updater.Models.TaskConfiguration
{
    public class GetUpdateConfiguration
    {
        public Uri Url { get; set; }
        public string Checksum { get; set; }
        public IProgress<DownloadProgressInfo> Progress { get; set; }
    }
}
