/*
 * Serves files through the local cache at /cache with a file query parameter. Get rejects a blank
 * value and redirects to it unchanged when IApplicationState.IsEnabled is false. Otherwise it
 * turns the value into an absolute Uri and streams the file from ICacheService. The request's
 * abort token is passed to the cache call, so a client disconnect cancels the fetch and ends as a
 * 499. Provider HTTP errors keep the provider's status code, and any other error is logged and
 * becomes a 500.
 */
using System;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching;
using ElvaRia.LocalCache.Caching.Exceptions.Provider;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Models.Api.Responses;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Controllers
{
    public class CacheController : Controller
    {
        private readonly ICacheService _cacheService;
        private readonly IApplicationState _applicationState;
        private readonly ILogger<CacheController> _logger;

        public CacheController(ICacheService cacheService, IApplicationState applicationState, ILogger<CacheController> logger)
        {
            _cacheService = cacheService;
            _applicationState = applicationState;
            _logger = logger;
        }

        [Route("cache")]
        [HttpGet]
        public async Task<ActionResult> Get(string file)
        {
            if (string.IsNullOrWhiteSpace(file))
            {
                return NotFound();
            }

            if (!_applicationState.IsEnabled)
            {
                // This runs before any parsing, so with caching turned off the raw parameter is
                // the redirect target.
                return Redirect(file);
            }

            if (!TryGetUri(file, out Uri uri))
            {
                return BadRequest("Bad file");
            }

            try
            {
                var result = await _cacheService
                    .RequestFile(uri, Request.HttpContext.RequestAborted)
                    .ConfigureAwait(false);

                // The true argument turns on range processing, so requests for part of a file can
                // be served from the stream.
                return File(result.Stream, result.ContentType, true);
            }
            catch (OperationCanceledException)
            {
                return StatusCode(499, new ErrorResponse("Request has been cancelled"));
            }
            catch (Exception e)
            {
                _logger.LogError(e, "Failed to get file from cache");

                if (e is ProviderStreamHttpException providerException)
                {
                    return StatusCode((int) providerException.StatusCode,
                        new ErrorResponse("Error getting file from provider")
                        {
                            Details = providerException.Message
                        });
                }

                return StatusCode(500, new ErrorResponse(e.Message));
            }
        }

        /// <summary>
        /// A protocol-relative value starting with "//" takes the current request's scheme, so on
        /// an https request it becomes "https:" followed by the value. Relative paths don't parse
        /// as absolute and give false.
        /// </summary>
        private bool TryGetUri(string file, out Uri uri)
        {
            if (file.StartsWith("//"))
            {
                file = Request.Scheme + ":" + file;
            }

            return Uri.TryCreate(file, UriKind.Absolute, out uri);
        }
    }
}
