using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Threading;
using ElvaRia.Components.Configuration;
using ElvaRia.Tests.SharedLibraries;
using Xunit;

namespace ElvaRia.Tests.ProductResources
{
    /// <summary>
    /// Some tests give 040 their own resource strings and all change the process-wide culture and CConfig's registry
    /// values, so they run alone, after the parallel collections.
    /// </summary>
    [CollectionDefinition(Name, DisableParallelization = true)]
    public class ProductResourcesCollection
    {
        public const string Name = "ElvaRia product resources";
    }

    /// <summary>040's resource strings, lookups, links and culture (CConfig lives in the registry).</summary>
    [Collection(ProductResourcesCollection.Name)]
    public class ResourcesTests : IDisposable
    {
        readonly RegistrySnapshot _elvaria = new RegistrySnapshot(CConfigTests.Root + "ElvaRia");
        readonly CultureInfo _culture = Thread.CurrentThread.CurrentCulture, _uiCulture = Thread.CurrentThread.CurrentUICulture;

        public ResourcesTests()
        {
            ForgetCached();
        }

        public void Dispose()
        {
            _elvaria.Restore();
            ForgetCached();
            Thread.CurrentThread.CurrentCulture = _culture;
            Thread.CurrentThread.CurrentUICulture = _uiCulture;
        }

        /// <summary>The resource manager and the cultures read once from CConfig.</summary>
        static void ForgetCached()
        {
            SetStatic(typeof(ElvaRia.Resources), "_resourceManager", null);
            SetStatic(typeof(ElvaRia.Resources), "_cultureString", null);
            SetStatic(typeof(OnlineLinkUtil), "_cultureInfo", null);
        }

        static void SetStatic(Type type, string field, object value)
        {
            type.GetField(field, BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, value);
        }

        /// <summary>Serves the given strings in place of the embedded resources (input made for one test).</summary>
        sealed class GivenStrings : System.Resources.ResourceManager
        {
            readonly Dictionary<string, string> _values;
            public GivenStrings(Dictionary<string, string> values) { _values = values; }
            public override string GetString(string name, CultureInfo culture) { string v; return _values.TryGetValue(name, out v) ? v : null; }
        }

        static void Give(string name, string value)
        {
            SetStatic(typeof(ElvaRia.Resources), "_resourceManager", new GivenStrings(new Dictionary<string, string> { { name, value } }));
        }

        [Fact]
        public void ResourceStrings_ComeFromTheEmbeddedResources()
        {
            foreach (var name in typeof(ElvaRia.Resources.ResourceNames).GetFields().Select(f => (string)f.GetValue(null)))
                Assert.False(string.IsNullOrEmpty(ElvaRia.Resources.ResourceManager.GetString(name)), name);
            Assert.StartsWith("http://127.0.0.1:", ElvaRia.Resources.OnlineUrl);
            Assert.DoesNotContain("/", ElvaRia.Resources.LocalWebSite);
            Assert.Contains("2024", ElvaRia.Resources.CopyrightNoticeFormat(2024));
            Assert.True(ElvaRia.Resources.EnableStaffAccess);
        }

        [Fact]
        public void Ratings_AreParsedAndLookedUp()
        {
            var ratings = ElvaRia.Resources.GetRatingsInfo();
            Assert.Equal(Enumerable.Range(1, 7), ratings.Select(r => r.ID));
            Assert.Equal(ratings[1].Title, RatingUtils.RatingStringByID(2));
            Assert.NotEqual("", ratings[1].Description);
            Assert.Equal("", RatingUtils.RatingStringByID(99));
        }

        [Fact]
        public void MalformedRating_IsReportedAsApplicationException()
        {
            Give("Ratings", "1:G;X:PG");
            var ex = Assert.Throws<ApplicationException>(() => ElvaRia.Resources.GetRatingsInfo());
            Assert.IsType<FormatException>(ex.InnerException);
        }

        [Fact]
        public void AudienceLevels_ByIdAndByIntendedValue()
        {
            var levels = ElvaRia.Resources.AllAudienceLevels;
            Assert.Equal(7, levels.Count);
            Assert.Equal(levels[2].Title, AudienceLevelUtils.AudienceStringByID(3));
            Assert.Equal("", AudienceLevelUtils.AudienceStringByID(42));
            // The highest bit (8192) names the top level, bit 0 the first: "first - top".
            Assert.Equal(levels[0].Title + " - " + levels[6].Title, AudienceLevelUtils.AudienceStringByIntended(8192 + 1));
            Assert.Equal(levels[6].Title, AudienceLevelUtils.AudienceStringByIntended(8192 + 4096));
            Assert.Equal("", AudienceLevelUtils.AudienceStringByIntended(0));
        }

        [Fact]
        public void AudienceRange_PicksTheStartAndEndLevelsOfTheBits()
        {
            // Start level 2 is 1 * 4^1, end level 3 is 2 * 4^2.
            var range = ElvaRia.Resources.GetAudienceRange(4 + 32);
            Assert.Equal(new[] { 2, 3 }, range.Select(l => l.ID));
            Assert.Equal(new[] { (int)Level.RangePosition.Start, (int)Level.RangePosition.End }, range.Select(l => (int)l.Position));
            Assert.Same(ElvaRia.Resources.GetAudienceLevelInfo(Level.RangePosition.Lower), ElvaRia.Resources.GetAudienceLevelInfo(Level.RangePosition.Start));
        }

        [Fact]
        public void StaffAccess_IsOffOnlyForFalse()
        {
            Give("EnableStaffAccessString", "FALSE");
            Assert.False(ElvaRia.Resources.EnableStaffAccess);
            Give("EnableStaffAccessString", "no");
            Assert.True(ElvaRia.Resources.EnableStaffAccess);
        }

        [Fact]
        public void PublisherRating_MapsByCountryCode()
        {
            Assert.Equal("61", ElvaRia.Resources.CountryCode);
            Assert.Equal(56UL, RatingHelper.MapPublisherRatingToMasterRating(1));
            Give("CountryCode", "44");
            Assert.NotEqual(0UL, RatingHelper.MapPublisherRatingToMasterRating(1));
            Give("CountryCode", "1");
            Assert.Equal(0UL, RatingHelper.MapPublisherRatingToMasterRating(1));
        }

        [Fact]
        public void OnlineLink_UsesOnlineUrlAndTheConfiguredCulture()
        {
            CConfig.ElvaRia.Culture = "en-NZ";
            Assert.Equal(ElvaRia.Resources.OnlineUrl + "/Share/Play?p=abc", OnlineLinkUtil.GetOnlineLink(" abc "));
            Assert.Equal("en-NZ", Thread.CurrentThread.CurrentUICulture.Name);
            Assert.Equal("en-NZ", System.Windows.Forms.Application.CurrentCulture.Name);
            Assert.Equal(ElvaRia.Resources.OnlineUrl + "/settings/local-cache", OnlineLinkUtil.GetLocalCacheOnlineDashboardUrl());
        }

        [Fact]
        public void TrackingCode_IsTheTextAfterTheMarker()
        {
            Assert.Equal("abc", OnlineLinkUtil.GetTrackingCode("http://host/?p=abc "));
            Assert.Null(OnlineLinkUtil.GetTrackingCode("http://host/Share/Play"));
            Assert.Null(OnlineLinkUtil.GetTrackingCode("/?p=abc"));
            Assert.Null(OnlineLinkUtil.GetTrackingCode(null));
        }

        [Fact]
        public void InitializeCulture_SetsTheConfiguredCulture()
        {
            CConfig.ElvaRia.Culture = "en-ZA";
            Assert.True(ElvaRia.Resources.InitializeCultureInfo(true));
            Assert.Equal("en-ZA", System.Windows.Forms.Application.CurrentCulture.Name);
            Assert.Equal("en-ZA", Thread.CurrentThread.CurrentUICulture.Name);
        }

        [Fact]
        public void InitializeCulture_WithABadCultureThrows()
        {
            CConfig.ElvaRia.Culture = "no-such-culture-name";
            Assert.ThrowsAny<ArgumentException>(() => ElvaRia.Resources.InitializeCultureInfo(true));
        }

        [Fact]
        public void FeatureFlags_HaveTheirDefaults()
        {
            Assert.False(Settings.Default.EnableRecorder);
            Assert.True(Settings.Default.Enable247Manager);
            Assert.True(Settings.Default.EnableMediaStore);
            Assert.True(Settings.Default.EnableHomeGenerator);
        }
    }
}
