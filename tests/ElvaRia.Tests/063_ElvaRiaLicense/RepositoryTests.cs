using System;
using System.Linq;
using System.Xml.Linq;
using ElvaRia.License;
using Xunit;

namespace ElvaRia.Tests.License
{
    /// <summary>The customer repository and the product-licence builders on the cvc database.</summary>
    [Collection(CvcCollection.Name)]
    public class RepositoryTests
    {
        public RepositoryTests()
        {
            Cvc.Reset();
        }

        static string Key(ProductLicense licence)
        {
            return (string)XElement.Parse(Encryption.Decrypt(licence.License)).Attribute("licence_key");
        }

        [Fact]
        public void GetCustomInfos_ReadsCustomersFromAnIdOnMapsTheirOfficeAndLeavesDeletedOnesOut()
        {
            Cvc.Customer(100, 1);
            Cvc.Customer(101, 1, name: "Alpha School", institutionId: 1);
            Cvc.Customer(102, 2, deleted: true);
            Cvc.Customer(103, 4, stateId: 2);
            Cvc.Customer(104, 9);

            CustomInfo[] customs = new CustomRepository().GetCustomInfos(101, 10).OrderBy(c => c.Id).ToArray();

            Assert.Equal(new[] { 101, 103, 104 }, customs.Select(c => c.Id));
            Assert.Equal(new[] { "AU", "CA", "AU" }, customs.Select(c => c.Country.ToString()));
            Assert.Equal(new[] { "Alpha School", "New South Wales", "Primary School", "Suburb 101" },
                new[] { customs[0].SchoolName, customs[0].State, customs[0].Institution, customs[0].Suburb });
            Assert.Equal("England", customs[1].State);
            Assert.Equal(2, new CustomRepository().GetCustomInfos(100, 2).Length);
        }

        [Fact]
        public void GetCustomIds_ListsLiveCustomersOfTheFourOfficesWithALiveLibraryLicence()
        {
            Cvc.Customer(203, 1); Cvc.Licence(203, 1, 0, 0, "A", "Full", Cvc.NextYear);
            Cvc.Customer(201, 2); Cvc.Licence(201, 1, 0, 0, "B", "Full", Cvc.LastYear); Cvc.Licence(201, 1, 0, 0, "C", "Full", Cvc.NextYear);
            Cvc.Customer(202, 1, deleted: true); Cvc.Licence(202, 1, 0, 0, "D", "Full", Cvc.NextYear);
            Cvc.Customer(204, 1); Cvc.Licence(204, 1, 0, 0, "E", "Full", Cvc.NextYear, deleted: true);
            Cvc.Customer(205, 9); Cvc.Licence(205, 1, 0, 0, "F", "Full", Cvc.NextYear);
            Cvc.Customer(206, 1, stateId: 0); Cvc.Licence(206, 1, 0, 0, "G", "Full", Cvc.NextYear);
            Cvc.Customer(207, 1); Cvc.Licence(207, 2, 0, 0, "H", "Full", Cvc.NextYear);

            Assert.Equal(new[] { 201, 203 }, new CustomRepository().GetCustomIds());
        }

        [Fact]
        public void LibraryBuilder_TakesTheChildLicenceFirstElseTheStandaloneOneAndLeavesExpiredOnesOut()
        {
            IProductLicenseBuilder builder = new ElvaRiaLibraryLicenseBuilder();
            Cvc.Customer(301, 1);
            Cvc.Licence(301, 1, 0, 0, "STANDALONE", "Full", Cvc.NextYear);
            Cvc.Licence(301, 13, 0, 7, "CHILD", "Full", Cvc.NextYear);
            Cvc.Customer(302, 1);
            Cvc.Licence(302, 13, 0, 7, "OLD-CHILD", "Full", Cvc.LastYear);
            Cvc.Licence(302, 2, 0, 0, "STANDALONE-2", null, Cvc.NextYear.AddDays(1));
            Cvc.Licence(302, 2, 0, 0, "SHORTER", "Full", Cvc.NextYear);
            Cvc.Customer(303, 1);
            Cvc.Licence(303, 1, 0, 0, "EXPIRED", "Full", Cvc.LastYear);
            Cvc.Licence(303, 1, 0, 0, "NO-DATE", "Full", null);

            ProductLicense child = builder.Build(new CustomInfo { Id = 301 }).Single();
            ProductLicense standalone = builder.Build(new CustomInfo { Id = 302 }).Single();

            Assert.Equal(new object[] { "Library", 301, "CHILD", false, true, Cvc.NextYear },
                new object[] { child.Product, child.CustomerId, Key(child), child.IsTrial, child.IsLicensed, child.ExpireDate });
            Assert.Equal("STANDALONE-2", Key(standalone));
            Assert.True(standalone.IsTrial); // a licence without a type counts as a trial
            Assert.Empty(builder.Build(new CustomInfo { Id = 303 }));
        }

        [Fact]
        public void ProductBuilders_EachGiveTheirProductFromItsLicenceType()
        {
            Cvc.Customer(310, 1);
            foreach (int typeId in new[] { 19, 21, 22, 23, 24, 25, 27, 30 })
                Cvc.Licence(310, typeId, 0, 7, "T" + typeId, "Full", Cvc.NextYear);
            Cvc.Licence(310, 5, 0, 0, "T5", "Trial", Cvc.NextYear);
            Cvc.Licence(310, 21, 0, 0, "LEGACY-HD", "Full", Cvc.NextYear);
            Cvc.Exec("INSERT INTO cv_inv_product VALUES (57, '24-7 Recorder', '0'), (58, 'Cables', '0')");
            Cvc.Exec("INSERT INTO cv_inv (inv_id, customer_id, inv_date, inv_total) VALUES (1, 310, '2020-02-03', 500), (2, 311, '2020-02-03', 500)");
            Cvc.Exec("INSERT INTO cv_inv_item (inv_id, inv_product_id, sub_total) VALUES (1, 57, 450), (2, 58, 50)");
            Cvc.Customer(311, 1);
            var builders = new[] { "ElvaRiaLibraryLicenseHdPlusBuilder", "ElvaRiaOnlineHdBuilder", "ElvaRiaWorkingSpaceBuilder",
                "ElvaRiaCloudStorage50GbBuilder", "ElvaRiaCloudStorage100GbBuilder", "ElvaRiaCloudStorage1TbBuilder",
                "ElvaRiaSingleSignOnBuilder", "CalnoRexBuilder", "ElvaRia247Builder" }
                .Select(name => Cvc.Builder<IProductLicenseBuilder>(name)).Concat(new[] { new NewProductLicenseBuilder(30) });

            ProductLicense[] licences = builders.SelectMany(b => b.Build(new CustomInfo { Id = 310 })).ToArray();

            Assert.Equal(new[] { "LibraryHd+", "ElvaRiaOnlineHd", "ElvaRiaWorkSpace", "ElvaRiaCloudStorage50GB", "ElvaRiaCloudStorage100GB",
                "ElvaRiaCloudStorage1TB", "ElvaRiaSingleSignOn", "AccessManager", "24-7", "Library" }, licences.Select(l => l.Product));
            Assert.Equal(new[] { "T19", "T21", "T22", "T23", "T24", "T25", "T27", "T30" },
                licences.Where(l => l.Product != "AccessManager" && l.Product != "24-7").Select(Key));
            Assert.Equal(new object[] { "T5", true, "", DateTime.MaxValue }, new object[] { licences[7].License, licences[7].IsTrial, licences[8].License, licences[8].ExpireDate });
            Assert.Empty(builders.SelectMany(b => b.Build(new CustomInfo { Id = 311 })));
        }
    }
}
