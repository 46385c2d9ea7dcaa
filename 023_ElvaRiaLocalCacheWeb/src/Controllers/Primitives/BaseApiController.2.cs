/*
 * Base class for JSON API controllers that applies the "Never" response cache profile to all their
 * actions.
 */
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Web.Controllers.Primitives;

[ResponseCache(CacheProfileName = "Never")]
public abstract class BaseApiController : Controller
{
}
