/*
 * Handles the server's download commands: "downloadtocache" validates a JSON request from the
 * message payload and hands its URLs, expiry and id to the cache populator, while
 * "updatedownloadprogressresult" only logs the server's reply to a progress report. Any failed
 * check logs a warning and drops the request without telling the server.
 */
using ElvaRia.LocalCache.Common.Abstractions.Services;
using ElvaRia.LocalCache.Sockets.Implementations.Commands.Primitives;
using ElvaRia.LocalCache.Sockets.Models.Download;
using CommandRouter.Attributes;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace ElvaRia.LocalCache.Sockets.Implementations.Commands
{
    public class DownloadCommand: BaseCommand
    {
        private readonly ICachePopulatorService _cachePopulatorService;
        private readonly ILogger<DownloadCommand> _logger;
        public DownloadCommand(ICachePopulatorService cachePopulatorService, 
            ILogger<DownloadCommand> logger)
        {
            this._cachePopulatorService = cachePopulatorService;
            _logger = logger;
        }

        [Command("downloadtocache")]
        public void DownloadToCache()
        {
            var data = GetData();
            if(data == null)
            {
                _logger.LogWarning("Failed to download item to cache. Missing data");
                return;
            }
            var request = JsonConvert.DeserializeObject<DownloadToCacheRequest>(data.ToString());
            if (request?.Urls == null || request.Urls.Count == 0)
            {
                _logger.LogWarning("Failed to download item to cache. Missing urls"); 
                return;
            }
            if (request.Id == 0)
            {
                _logger.LogWarning("Failed to download item to cache. Missing download id"); 
                return;
            }
            var urls = new List<Uri>();
            // Every URL must parse as absolute; one bad entry rejects the whole request, so
            // nothing is queued for a list that is only partly valid.
            foreach (var url in request.Urls)
            {
                if(!Uri.TryCreate(url,UriKind.Absolute, out var uri))
                {
                    _logger.LogWarning("Failed to download item to cache. Bad download URL {url}", url);
                    return;
                }
                urls.Add(uri);

            }
            // Reached only after all checks pass, with a non-empty list of absolute URIs and a
            // non-zero id.
            _cachePopulatorService.AddToCache(urls, request.ExpiresOn, request.Id);
            _logger.LogInformation("Received request to download item {DownloadId}", request.Id);


        }
        [Command("updatedownloadprogressresult")]
        public void UpdateDownloadProgressResult(ulong downloadId, string result)
        {
            // Lower-casing makes the match case-insensitive, so "Error" or "ERROR" is logged as an
            // error and any other value only at debug level.
            var res = result.ToLower();
            switch(res)
            {
                case "error":
                    _logger.LogError("UpdateDownloadProgressResult {DownloadId}: {Result}", downloadId, result);
                    break;

                default:
                    _logger.LogDebug("UpdateDownloadProgressResult {DownloadId}: {Result}", downloadId, result);
                    break;

            }
        }
    }
}
