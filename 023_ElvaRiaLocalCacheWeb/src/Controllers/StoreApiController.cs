/*
 * Provides the authenticated API for cache stores: listing, creating, growing and deleting them,
 * plus the minimum size the client needs for its create form. Each changing action validates its
 * input first, checking sizes against FileCacheOptions.MinCacheStoreSize, and then calls the cache
 * service. Service exceptions are mapped to HTTP codes: not-found exceptions become 404 and file
 * system errors become 500 with their message. In grow and delete, any other exception is logged
 * and returned as a generic 500.
 */
using System;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching;
using ElvaRia.LocalCache.Caching.Exceptions;
using ElvaRia.LocalCache.Caching.Exceptions.FileSystem;
using ElvaRia.LocalCache.Common;
using ElvaRia.LocalCache.Common.Models.Api.Responses;
using ElvaRia.LocalCache.Common.Utils;
using ElvaRia.LocalCache.Web.Controllers.Primitives;
using ElvaRia.LocalCache.Web.Models.Requests.Stores;
using ElvaRia.LocalCache.Web.Models.Responses;
using ElvaRia.LocalCache.Web.Utils;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;

namespace ElvaRia.LocalCache.Web.Controllers
{
    [Authorize]
    [Route("api/stores")]
    public class StoreApiController : BaseApiController
    {
        private readonly ICacheService _cacheService;
        private readonly ILogger<StoreApiController> _logger;
        private readonly FileCacheOptions _fileCacheOptions;

        public StoreApiController(
            ICacheService cacheService,
            ILogger<StoreApiController> logger,
            FileCacheOptions fileCacheOptions)
        {
            _cacheService = cacheService;
            _logger = logger;
            _fileCacheOptions = fileCacheOptions;
        }

        [HttpGet]
        public async Task<IActionResult> GetStores()
        {
            var stores = await _cacheService.GetRepositories().ConfigureAwait(false);
            return Ok(stores);
        }

        [HttpPost]
        public async Task<IActionResult> AddStore([FromBody] NewStoreRequest newStore)
        {
            // A null body and a blank path both fail here, so newStore is non-null below.
            if (string.IsNullOrWhiteSpace(newStore?.Path))
            {
                return BadRequest(new ErrorResponse("Path required"));
            }

            // A MaxSize equal to the minimum is accepted, since only smaller values are rejected.
            if (newStore.MaxSize < _fileCacheOptions.MinCacheStoreSize)
            {
                return BadRequest(new ErrorResponse(
                    $"Max size must be greater than {Helpers.BytesToHuman(_fileCacheOptions.MinCacheStoreSize)}"));
            }

            try
            {
                // MaxSize is passed for both size arguments, together with the fixed "opfs" value
                // and the default block size.
                var newRepo = await _cacheService.AddRepository(newStore.Path, newStore.MaxSize, newStore.MaxSize,
                        "opfs", Constants.DefaultBlockSize)
                    .ConfigureAwait(false);
                return Ok(newRepo);
            }
            catch (CachingIOException ex)
            {
                // Caching I/O and file system creation failures return their own message as a 500;
                // other exceptions are not caught in this action.
                return StatusCode(500, new ErrorResponse(ex.Message));
            }
            catch (FileSystemCreationException ex)
            {
                return StatusCode(500, new ErrorResponse(ex.Message));
            }
        }

        [HttpPost]
        [Route("{id}/grow")]
        public async Task<IActionResult> GrowStore(Guid id, [FromBody] GrowStoreRequest growStore)
        {
            if (id == Guid.Empty)
            {
                return BadRequest(new ErrorResponse("Id is required"));
            }

            // A missing body and a zero or negative size are both reported as a missing maxSize.
            if (growStore == null || growStore.MaxSize <= 0)
            {
                return BadRequest(new ErrorResponse("maxSize is required"));
            }

            // Next the size must reach the configured minimum; with a 1 GiB minimum, a request for
            // 512 MiB is rejected here.
            if (growStore.MaxSize < _fileCacheOptions.MinCacheStoreSize)
            {
                return BadRequest(new ErrorResponse(
                    $"You must allocate at least {Helpers.BytesToHuman(_fileCacheOptions.MinCacheStoreSize)} to Local Cache"));
            }

            var currentRepository = await _cacheService.GetRepository(id);
            if (currentRepository == null)
            {
                return NotFound(new ErrorResponse("Unknown repository"));
            }

            // The cast cannot wrap because MaxSize is positive at this point; an equal size
            // passes, so growing to the current size still reaches the cache service.
            if ((ulong)growStore.MaxSize < currentRepository.MaxSize)
            {
                return BadRequest(
                    new ErrorResponse("The new storage size must be greater than the existing storage size"));
            }

            try
            {
                // The repository can still disappear between the lookup and this call, which is
                // why the not-found exception is also handled.
                await _cacheService.GrowRepository(id, growStore.MaxSize).ConfigureAwait(false);
                return Ok();
            }
            catch (RepositoryNotFoundException ex)
            {
                return StatusCode(404, new ErrorResponse(ex.Message));
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Failed to grow store {Id}", id);
                // Only file system exceptions show their message to the client; any other error
                // text stays in the log.
                if (ex is FileSystemException fex)
                {
                    return StatusCode(500, new ErrorResponse(fex.Message));
                }

                return StatusCode(500, new ErrorResponse("Failed to grow store"));
            }
        }

        [HttpDelete]
        [Route("{id}")]
        public async Task<IActionResult> DeleteStore(Guid id)
        {
            if (id == Guid.Empty)
            {
                return BadRequest(new ErrorResponse("Id is required"));
            }

            try
            {
                await _cacheService.DeleteRepository(id).ConfigureAwait(false);
                return Ok();
            }
            catch (RepositoryNotFoundException ex)
            {
                return StatusCode(404, new ErrorResponse(ex.Message));
            }
            catch (Exception ex)
            {
                // Unexpected failures are logged with the store id and returned as a generic 500.
                _logger.LogError(ex, "Failed to delete store {Id}", id);
                return StatusCode(500, new ErrorResponse("Failed to delete repository"));
            }
        }

        [HttpGet("create-options")]
        public IActionResult GetCreateOptions()
        {
            // Lets the client check sizes against the same minimum that the create and grow
            // actions enforce.
            return Ok(new { MinCacheStoreSize = _fileCacheOptions.MinCacheStoreSize });
        }
    }
}
