/*
 * Handles the server's "invalidate" command for one cached file: it cancels any download of that
 * URI, deletes the cached copy and reports the outcome back to the server. A file string that is
 * not an absolute URI is the only case that ends without a reply.
 */
using ElvaRia.LocalCache.Caching;
using ElvaRia.LocalCache.Common.Abstractions.Services;
using ElvaRia.LocalCache.Sockets.Abstractions;
using ElvaRia.LocalCache.Sockets.Implementations.Commands.Primitives;
using ElvaRia.LocalCache.Sockets.Models.Enums;
using CommandRouter.Attributes;
using Microsoft.Extensions.Logging;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Sockets.Implementations.Commands
{
    public class InvalidationCommand : BaseCommand
    {
        private readonly ICacheService _cacheService;
        private readonly IServerMessageSender _serverMsgSender;
        private readonly ILogger<InvalidationCommand> _logger;
        private readonly ICachePopulatorService _cachePopulatorService;

        public InvalidationCommand(
            ICacheService cacheService,
            IServerMessageSender serverMsgSender,
            ILogger<InvalidationCommand> logger,
            ICachePopulatorService cachePopulatorService)
        {
            _cacheService = cacheService;
            _serverMsgSender = serverMsgSender;
            _logger = logger;
            _cachePopulatorService = cachePopulatorService;
        }

        [Command("invalidate")]
        public async Task Invalidate(string file)
        {
            if(!Uri.TryCreate(file, UriKind.Absolute, out var fileUri) )
            {
                _logger.LogError("Invalid file {File}", file);
                return;
            }
            await this._cachePopulatorService.CancelDownloadAsync(fileUri).ConfigureAwait(false);
            // Starts as Failed, so an exception from DeleteFile is reported as Failed; otherwise
            // true maps to Ok and false to FileInUse.
            var result = InvalidateResult.Failed;
            try
            {
                var deleted = await _cacheService.DeleteFile(fileUri, CancellationToken.None).ConfigureAwait(false);
                result = deleted ? InvalidateResult.Ok: InvalidateResult.FileInUse;
            }
            catch(Exception ex)
            {
                _logger.LogError(ex, "Failed to delete file {File} on invalidate request.", file);
            }

            // The reply carries the original file string, not the parsed URI, and a time 24 hours
            // from now.
            await _serverMsgSender.SendInvalidateResult(file, result, DateTimeOffset.UtcNow + TimeSpan.FromHours(24)).ConfigureAwait(false);
        }

    }
}
