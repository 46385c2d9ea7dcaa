using System;
using System.Reflection;
using Xunit;
using Native = global::ElvaRia.LocalCache.Native;

namespace ElvaRia.Tests.LocalCacheNative
{
    /// <summary>
    /// The native client-credentials reader: the LocalCacheNative library is absent, so each read fails at its
    /// first native call, caches nothing, and the next read calls the library again.
    /// </summary>
    public class LocalCacheNativeTests
    {
        [Fact]
        public void EveryReadCallsTheAbsentLibraryAndCachesNothing()
        {
            FieldInfo cache = typeof(Native.InternalResources).GetField("_configData", BindingFlags.NonPublic | BindingFlags.Static);

            Assert.Throws<DllNotFoundException>(() => Native.InternalResources.ClientId);
            Assert.Null(cache.GetValue(null));
            Assert.Throws<DllNotFoundException>(() => Native.InternalResources.SslCertPassword);
            Assert.Null(cache.GetValue(null));
        }
    }
}
