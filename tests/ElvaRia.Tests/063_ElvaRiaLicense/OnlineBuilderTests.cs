using System.Linq;
using ElvaRia.License;
using ElvaRia.Tests.UploadComponents;
using Xunit;

namespace ElvaRia.Tests.License
{
    /// <summary>The Online product licence through 029's wsAdmin, whose default URL is that of the refusing stubs/WsAdmin.</summary>
    [Collection(WsAdminCollection.Name)]
    public class OnlineBuilderTests
    {
        private readonly WsAdminFixture fx;

        public OnlineBuilderTests(WsAdminFixture fx) { this.fx = fx; }

        [Fact]
        public void OnlineBuilder_GetsNoAdminLoginFromTheRefusingHomeAdminService()
        {
            IProductLicenseBuilder builder = new ElvaRiaOnlineBuilder();
            int calls = fx.StandIn.Calls.Count;

            ProductLicense online = builder.Build(new CustomInfo { Id = 7 }).Single();

            Assert.Equal(new[] { "GetCustomerLicenceForCentral" }, fx.StandIn.CallsFrom(calls));
            Assert.Equal(new object[] { "Online", 7, null }, new object[] { online.Product, online.CustomerId, online.License });
        }
    }
}
