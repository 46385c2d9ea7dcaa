/*
 * Redirects old Media/{fileName} paths to /cache, passing the name as the file parameter.
 */
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Controllers
{
    public class LegacyController : Controller
    {
        [Route("Media/{fileName}")]
        public ActionResult LegacyRedirect(string fileName)
        {
            return Redirect($"/cache?file={fileName}");
        }
    }
}
