/*
 * Declares an asynchronous source that produces statistics output as a string.
 */
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Statistics.Abstractions
{
    public interface IStatisticsOutputGenerator
    {
        Task<string> GetOutput();
    }
}
