/*
 * Contract for asynchronous setup, with a flag reporting whether it has completed.
 */
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Common.Initializer
{
    public interface IInitializable
    {
        Task InitializeAsync();
        bool IsInitialized { get; }
    }
}
