using System.Collections.Generic;
using System.Linq;
using Xunit;
using Xunit.Abstractions;

[assembly: TestCollectionOrderer("ElvaRia.Tests.SystemWebLastOrderer", "ElvaRia.Tests")]

namespace ElvaRia.Tests
{
    /// <summary>
    /// Under Mono, the first call into System.Web's HttpUtility swaps the process's configuration system for
    /// the web one, after which app.config sections (WCF endpoints, custom sections) read as empty. The test
    /// collections whose product code calls it (016's cache keys, 021 through 016, 029's video links) run after the others.
    /// </summary>
    public class SystemWebLastOrderer : ITestCollectionOrderer
    {
        private static readonly string[] Last = { ".LocalCacheCaching.", ".LocalCacheSockets.", ".UploadComponents.", "029 wsAdmin", "ElvaRiaLibraryRegistry" };

        public IEnumerable<ITestCollection> OrderTestCollections(IEnumerable<ITestCollection> testCollections)
        {
            return testCollections.OrderBy(c => Last.Any(name => c.DisplayName.Contains(name)) ? 1 : 0).ThenBy(c => c.DisplayName);
        }
    }
}
