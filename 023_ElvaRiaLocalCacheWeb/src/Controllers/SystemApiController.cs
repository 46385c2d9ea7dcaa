/*
 * Authenticated JSON API for browsing and creating folders on the host machine. It lists drives,
 * reads one folder through SystemHelper, creates directories and reports the machine name.
 * Access-denied failures become 400 responses with an ErrorResponse message rather than server
 * errors.
 */
using System;
using ElvaRia.LocalCache.Common.Models.Api.Responses;
using ElvaRia.LocalCache.Common.Utils.DirectoryHelper;
using ElvaRia.LocalCache.Web.Controllers.Primitives;
using ElvaRia.LocalCache.Web.Models;
using ElvaRia.LocalCache.Web.Models.Requests;
using ElvaRia.LocalCache.Web.Utils;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Web.Controllers
{
    [Authorize]
    [Route("api/system")]
    public class SystemApiController : BaseApiController
    {
        [Route("drives")]
        public IActionResult GetSystemDrives()
        {
            return Ok(DirectoryHelper.GetDrives());
        }

        [Route("folders")]
        public IActionResult GetFolders(string path)
        {
            try
            {
                // Relative paths are refused, so a lookup does not depend on the process's current
                // directory.
                if (!DirectoryHelper.IsFullPath(path))
                {
                    return BadRequest(new ErrorResponse("Only rooted paths are allowed"));
                }

                var folder = SystemHelper.GetFolder(path);

                if (folder == null)
                {
                    return NotFound();
                }

                return Ok(folder);
            }
            catch (UnauthorizedAccessException)
            {
                return BadRequest(
                    new ErrorResponse($"Access to the path '{path}' is denied.")
                );
            }
        }

        [Route("folders")]
        [HttpPost]
        public IActionResult CreateFolder([FromBody] CreateFolderRequest request)
        {
            // This check covers both a missing body and a blank path, so request is non-null from
            // here on.
            if (string.IsNullOrWhiteSpace(request?.Path))
            {
                return BadRequest(new ErrorResponse("Path is required"));
            }

            try
            {
                // An existing directory is reported as an error because CreateDirectory would
                // otherwise return without complaint.
                if (System.IO.Directory.Exists(request.Path))
                {
                    return BadRequest(new ErrorResponse("Path already exists"));
                }

                System.IO.Directory.CreateDirectory(request.Path);
            }
            catch (UnauthorizedAccessException)
            {
                return BadRequest(
                    new ErrorResponse($"Access to the path '{request.Path}' is denied.")
                );
            }
            catch
            {
                // Any other failure, such as an invalid path or an I/O error, returns 500 with a
                // generic message.
                return StatusCode(StatusCodes.Status500InternalServerError, new ErrorResponse("Failed to create folder"));
            }

            return Ok();
        }

        [Route("environment")]
        [HttpGet]
        public IActionResult GetEnvironmentInfo()
        {
            return Ok(new EnvironmentResponse
            {
                MachineName = Environment.MachineName
            });
        }
    }
}
