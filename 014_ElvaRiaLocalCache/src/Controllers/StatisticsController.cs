/*
 * Exposes statistics at /stats, which accepts any HTTP verb. The text built by
 * IStatisticsOutputGenerator is returned unchanged as a UTF-8 application/json response, so the
 * generator must produce valid JSON.
 */
using System.Text;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Statistics.Abstractions;
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Controllers
{
    public class StatisticsController : Controller
    {
        private readonly IStatisticsOutputGenerator _outputGenerator;

        public StatisticsController(IStatisticsOutputGenerator outputGenerator)
        {
            _outputGenerator = outputGenerator;
        }

        [Route("stats")]
        public async Task<IActionResult> Get()
        {
            var output = await _outputGenerator.GetOutput().ConfigureAwait(false);

            return Content(output, "application/json", Encoding.UTF8);
        }
    }
}
