using System;
using System.Linq;
using ElvaRia.License;
using ElvaRia.License.LibraryData;
using Xunit;

namespace ElvaRia.Tests.License
{
    /// <summary>The content-licence builders and the content libraries on the cvc database.</summary>
    [Collection(CvcCollection.Name)]
    public class ContentTests
    {
        public ContentTests()
        {
            Cvc.Reset();
        }

        static string Describe(ContentLicense l)
        {
            return string.Format("{0} {1} {2} licensed={3} trial={4}", l.CustomerId, l.LibraryName, l.License, l.IsLicensed, l.IsTrial);
        }

        static string[] Build(IContentLicenseBuilder builder, int customerId)
        {
            return builder.Build(customerId).Select(Describe).ToArray();
        }

        [Fact]
        public void CvdlPrimary_TakesTheCollectionThenTheCvdlThenTheLegacyLicence()
        {
            IContentLicenseBuilder builder = new CvdlPrimaryBuilder();
            Cvc.Customer(401, 1);
            Cvc.Licence(401, 33, 1, 7, "COLLECTION", "Full", Cvc.NextYear);
            Cvc.Licence(401, 14, 1, 7, "CVDL", "Full", Cvc.NextYear);
            Cvc.Customer(402, 3);
            Cvc.Licence(402, 14, 1, 7, "CVDL-EXPIRED", "Trial", Cvc.LastYear);
            Cvc.Licence(402, 1, 0, 0, "LEGACY", "Full", Cvc.NextYear);
            Cvc.Customer(403, 4);
            Cvc.Licence(403, 1, 0, 0, "LEGACY-CA", "Full", Cvc.NextYear);
            Cvc.Customer(404, 1, deleted: true);
            Cvc.Licence(404, 1, 0, 0, "DELETED", "Full", Cvc.NextYear);

            Assert.Equal(new[] { "401 AU-CVDLPrimary COLLECTION licensed=True trial=False" }, Build(builder, 401));
            Assert.Equal(new[] { "402 NZ-CVDLPrimary CVDL-EXPIRED licensed=False trial=True" }, Build(builder, 402));
            Assert.Equal(new[] { "403 CA-CVDLElementry LEGACY-CA licensed=True trial=False" }, Build(builder, 403));
            Assert.Empty(Build(builder, 404));
        }

        [Fact]
        public void SecondaryBuilders_PreferCurriculumPlusSecondaryAndDropLibrariesTheOfficeDoesNotHave()
        {
            Cvc.Customer(411, 2);
            Cvc.Licence(411, 7, 0, 7, "4L-UK", "Full", Cvc.NextYear);
            Cvc.Licence(411, 4, 0, 0, "DISCOVERY-LEGACY", "Full", Cvc.NextYear);
            Cvc.Customer(412, 4);
            Cvc.Licence(412, 4, 0, 7, "DISCOVERY-CA", "Full", Cvc.NextYear);
            Cvc.Licence(412, 14, 2, 7, "SECONDARY-CA", "Full", Cvc.NextYear);
            Cvc.Customer(413, 3);
            Cvc.Licence(413, 34, 2, 7, "PLUS", "Full", Cvc.NextYear);
            Cvc.Licence(413, 7, 0, 0, "4L-LEGACY", "Full", Cvc.NextYear);

            Assert.Empty(Build(new ElvaRia4LearningBuilder(), 411)); // UK has no 4Learning library
            Assert.Equal(new[] { "411 UK-DiscoveryEducation DISCOVERY-LEGACY licensed=True trial=False" }, Build(new ElvaRiaDiscoveryBuilder(), 411));
            Assert.Empty(Build(new ElvaRiaDiscoveryBuilder(), 412)); // CA falls back to the AU name, which CA does not have
            Assert.Equal(new[] { "412 CA-CVDLSecondary SECONDARY-CA licensed=True trial=False" }, Build(new CvdlSecondaryBuilder(), 412));
            Assert.Equal(new[] { "413 NZ-4Learning PLUS licensed=True trial=False" }, Build(new ElvaRia4LearningBuilder(), 413));
            Assert.Equal(new[] { "413 NZ-CVDLSecondary PLUS licensed=True trial=False" }, Build(new CvdlSecondaryBuilder(), 413));
        }

        [Fact]
        public void BindingBuilders_NameTheLibraryBoundToTheCustomersOffice()
        {
            var bindings = new[] { new OfficeToLibraryBinding(CountryOfficeCode.AU, "AU-CurriculumLibraryPlusSecondary"),
                new OfficeToLibraryBinding(CountryOfficeCode.NZ, "NZ-GettyImagesSecondary") };
            Cvc.Customer(421, 1);
            Cvc.Licence(421, 34, 2, 7, "PLUS-TODAY", "Full", DateTime.Today);
            Cvc.Licence(421, 20, 2, 7, "GETTY", "Full", Cvc.NextYear);
            Cvc.Customer(422, 3);
            Cvc.Licence(422, 20, 2, 7, "GETTY-NZ", null, Cvc.NextYear);
            Cvc.Customer(423, 2);
            Cvc.Customer(424, 1, deleted: true);

            Assert.Equal(new[] { "421 AU-CurriculumLibraryPlusSecondary  licensed=False trial=False" }, Build(new NewContentLicenseBuilder(34, 2, bindings), 421));
            Assert.Equal(new[] { "421 AU-CurriculumLibraryPlusSecondary PLUS-TODAY licensed=True trial=False" },
                Build(Cvc.Builder<IContentLicenseBuilder>("ElvaRiaGettyImagesBuilder", 2, bindings), 421));
            Assert.Equal(new[] { "422 NZ-GettyImagesSecondary GETTY-NZ licensed=True trial=True" },
                Build(Cvc.Builder<IContentLicenseBuilder>("ElvaRiaGettyImagesBuilder", 2, bindings), 422));
            var legacy = Cvc.Builder<IContentLicenseBuilder>("LegacyCurriculumLibraryBuilder", new object[] { bindings });
            Assert.Equal(new[] { "421 AU-CurriculumLibraryPlusSecondary  licensed=True trial=False" }, Build(legacy, 421));
            Assert.Equal(DateTime.MinValue, legacy.Build(421)[0].ExpireDate);
            Assert.Empty(Build(legacy, 423));
            Assert.Empty(Build(legacy, 424));
        }

        [Fact]
        public void ContentLibraryNames_AreTheOfficesOwn()
        {
            using (var manager = new ContentLibraryManager(null))
            {
                Assert.Equal(new[] { "CA-CVDLElementry", "CA-CVDLSecondary" }, manager.GetContentLibraryNames(CountryOfficeCode.CA));
                Assert.True(manager.IsLibraryNameValid(CountryOfficeCode.NZ, "NZ-4Learning"));
                Assert.False(manager.IsLibraryNameValid(CountryOfficeCode.UK, "UK-4Learning"));
            }
        }

        [Fact]
        public void GetContentLibrary_GivesTheTitleAndItemCodesOfAKnownLibrary()
        {
            Cvc.Exec("INSERT INTO cv_library_item (library_key, item_code, deleted) VALUES (2, 'CV0002', '0'), (2, 'CV0001', '0'), (2, 'CV0003', '1'), (3, 'CV0100', '0')");
            var repository = new ContentRepository(new CentralDataService(), new MediastoreDataFactory());

            ContentLibrary library = repository.GetContentLibrary("NZ-CVDLPrimary");

            Assert.Equal("NZ-CVDLPrimary", library.Name);
            Assert.StartsWith("ElvaRia Digital Video Library", library.Title);
            Assert.EndsWith("For Primary Schools", library.Title);
            Assert.Equal(new[] { "CV0001", "CV0002" }, library.ItemCodes);
            Assert.Null(repository.GetContentLibrary("XX-Unknown"));
        }
    }
}
