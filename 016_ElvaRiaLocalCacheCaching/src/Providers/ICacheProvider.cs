/*
 * Content source checked with CanProvide for a request string, then read whole or by offset and
 * optional length as a ProviderStream.
 */
using ElvaRia.LocalCache.Caching.IO;
using System.Threading;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Caching.Providers
{
    public interface ICacheProvider
    {
        bool CanProvide(string request);

        Task<ProviderStream> Get(string request, CancellationToken cancellationToken);

        Task<ProviderStream> Get(string request, long offset, long? length, CancellationToken cancellationToken);
    }
}
