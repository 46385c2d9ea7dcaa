/*
 * Authenticated JSON API for listing, adding, growing and deleting cache repositories. Each action
 * checks its input, calls the cache service, and turns known exceptions into status codes with an
 * ErrorResponse body. Not-found repository errors become 404. The file system and caching IO
 * errors listed in each action become 500 with their message. Grow and delete also catch every
 * other exception and return a generic 500.
 */
using System;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching.Exceptions;
using ElvaRia.LocalCache.Caching.Exceptions.FileSystem;
using ElvaRia.LocalCache.Common;
using ElvaRia.LocalCache.Common.Models.Api.Responses;
using ElvaRia.LocalCache.Web.Controllers.Primitives;
using ElvaRia.LocalCache.Web.Models.Requests.Stores;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using ICacheService = ElvaRia.LocalCache.Caching.ICacheService;

namespace ElvaRia.LocalCache.Web.Controllers;

[Authorize]
[Route("api/stores")]
public class StoreApiController : BaseApiController
{
    private readonly ICacheService _cacheService;

    public StoreApiController(ICacheService cacheService)
    {
        _cacheService = cacheService;
    }

    [HttpGet]
    public async Task<IActionResult> GetStores()
    {
        var result = await _cacheService.GetRepositories().ConfigureAwait(false);
        return Ok(result);
    }

    [HttpPost]
    public async Task<IActionResult> AddStore([FromBody] NewStoreRequest newStore)
    {
        // A missing body and a blank path both give 400.
        if (string.IsNullOrWhiteSpace(newStore?.Path))
        {
            return BadRequest(new ErrorResponse("Path required"));
        }

        try
        {
            // Only Path and MaxSize come from the request; the other arguments are fixed here.
            var repo = await _cacheService
                .AddRepository(newStore.Path, 0ul, newStore.MaxSize, "opfs", Constants.DefaultBlockSize)
                .ConfigureAwait(false);

            return Ok(repo);
        }
        catch (CachingIOException e)
        {
            return StatusCode(500, new ErrorResponse(e.Message));
        }
        catch (FileSystemCreationException e)
        {
            return StatusCode(500, new ErrorResponse(e.Message));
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

        // Rejecting values of 0 or below stops the ulong cast below from wrapping: -1 cast to
        // ulong would become 18446744073709551615.
        if (growStore == null || growStore.MaxSize <= 0)
        {
            return BadRequest(new ErrorResponse("Cannot grow by 0 bytes"));
        }

        try
        {
            await _cacheService.GrowRepository(id, (ulong)growStore.MaxSize).ConfigureAwait(false);
            return Ok();
        }
        catch (RepositoryNotFoundException e)
        {
            return StatusCode(404, new ErrorResponse(e.Message));
        }
        catch (FileSystemException e)
        {
            return StatusCode(500, new ErrorResponse(e.Message));
        }
        catch (Exception)
        {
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
        catch (RepositoryNotFoundException e)
        {
            return StatusCode(404, new ErrorResponse(e.Message));
        }
        catch
        {
            return StatusCode(500, new ErrorResponse("Failed to delete repository"));
        }
    }
}
