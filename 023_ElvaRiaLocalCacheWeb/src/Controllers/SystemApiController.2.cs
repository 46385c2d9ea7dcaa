/*
 * Authenticated JSON API that lets the admin UI browse and create folders on the host. drives
 * lists the drives, folders (GET) lists a rooted path, folders (POST) creates a directory, and
 * environment returns the machine name. Access-denied errors become 400 responses that name the
 * path. Other failures are handled per action.
 */
using System;
using System.IO;
using ElvaRia.LocalCache.Common.Models.Api.Responses;
using ElvaRia.LocalCache.Common.Utils.DirectoryHelper;
using ElvaRia.LocalCache.Web.Controllers.Primitives;
using ElvaRia.LocalCache.Web.Models;
using ElvaRia.LocalCache.Web.Models.Requests;
using ElvaRia.LocalCache.Web.Utils;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Web.Controllers;

[Authorize]
[Route("api/system")]
public class SystemApiController : BaseApiController
{
    /// <summary>
    /// With no verb attribute, this route and GET folders accept any HTTP method.
    /// </summary>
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
            // Don't allow relative paths.
            if (!DirectoryHelper.IsFullPath(path))
            {
                return BadRequest(new ErrorResponse("Only rooted paths are allowed"));
            }

            var result = SystemHelper.GetFolder(path);

            // SystemHelper returns null when it finds nothing, and that is sent as 404.
            if (result == null)
            {
                return NotFound();
            }

            return Ok(result);
        }
        catch (UnauthorizedAccessException)
        {
            return BadRequest(new ErrorResponse($"Access to the path '{path}' is denied."));
        }
    }

    [Route("folders")]
    [HttpPost]
    public IActionResult CreateFolder([FromBody] CreateFolderRequest request)
    {
        if (string.IsNullOrWhiteSpace(request?.Path))
        {
            return BadRequest(new ErrorResponse("Path is required"));
        }

        try
        {
            // Directory.CreateDirectory does not throw when the directory already exists, so this
            // check is the only way the caller learns the path was taken.
            if (Directory.Exists(request.Path))
            {
                return BadRequest(new ErrorResponse("Path already exists"));
            }

            Directory.CreateDirectory(request.Path);
        }
        catch(UnauthorizedAccessException)
        {
            return BadRequest(new ErrorResponse($"Access to the path '{request.Path}' is denied."));
        }
        catch
        {
            return StatusCode(500, new ErrorResponse("Failed to create folder"));
        }

        return Ok();
    }

    [Route("environment")]
    [HttpGet]
    public IActionResult GetEnvironmentInfo()
    {
        return Ok(new EnvironmentResponse()
        {
            MachineName = Environment.MachineName
        });
    }
}
