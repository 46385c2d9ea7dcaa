using System.Collections.Generic;
using System.Linq;
using Xunit;
using Xunit.Abstractions;

[assembly: TestCollectionOrderer("ElvaRia.Tests.SystemWebLastOrderer", "ElvaRia.Tests")]

namespace ElvaRia.Tests
{
    /// <summary>
    /// Under Mono, the first call into System.Web's HttpUtility (016's cache keys, 029's video links and their
    /// callers), or the first System.Web.Services SOAP client (029's wsAdmin), swaps the process's configuration system for the web one, after which app.config sections (WCF
    /// client endpoints, custom sections) read as empty. The collections whose code reads app.config run first.
    /// </summary>
    public class SystemWebLastOrderer : ITestCollectionOrderer
    {
        private static readonly string[] First = { ".ClientFactoryTests", "ElvaRiaOnline", "ElvaRiaWizard", "Licence", ".License.", ".LicenseValidator.", "Library server client", ".HostAddressTests", ".RemoteManagerTests" };

        public IEnumerable<ITestCollection> OrderTestCollections(IEnumerable<ITestCollection> testCollections)
        {
            return testCollections.OrderBy(c => First.Any(name => c.DisplayName.Contains(name)) ? 0 : 1).ThenBy(c => c.DisplayName);
        }
    }
}
