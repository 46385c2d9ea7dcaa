using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ElvaRia.Publisher.LiteDataStore;
using ElvaRia.Publisher.LiteDataStore.Models;
using Xunit;

namespace ElvaRia.Tests.PublisherLiteDataStore
{
    /// <summary>The MediaStore LiteDB store on a MediaStore.db in a temp folder.</summary>
    public class ValbeNixTests : IDisposable
    {
        // Ids above long.MaxValue, as MediaStore ids may be.
        const ulong Big = (ulong)long.MaxValue + 7;
        readonly string _dir = Path.Combine(Path.GetTempPath(), "valbenix-" + Guid.NewGuid().ToString("N"));
        readonly ValbeNix _store;

        public ValbeNixTests()
        {
            Directory.CreateDirectory(_dir);
            _store = new ValbeNix(_dir);
        }

        public void Dispose()
        {
            Directory.Delete(_dir, true);
        }

        [Fact]
        public void AddAsset_StoresItWithASubjectReference()
        {
            var subject = _store.AddSubject(new ContentSubject { SubjectId = Big, SubjectName = "Science" });
            Assert.NotNull(subject.Id);

            var asset = _store.AddAsset(new ContentAsset { AssetId = Big + 1, Subject = subject });

            Assert.NotNull(asset.Id);
            Assert.True(File.Exists(Path.Combine(_dir, "MediaStore.db")));
            Assert.Equal(2, _store.AddSubjects(new List<ContentSubject> { new ContentSubject { SubjectId = 2 }, new ContentSubject { SubjectId = 3 } }));
            Assert.Equal("Science", _store.GetAssetById(Big + 1).Subject.SubjectName);
            // The subject is stored as a reference to ContentSubjects, not embedded.
            using (var db = new LiteDB.LiteDatabase(Path.Combine(_dir, "MediaStore.db")))
            {
                var stored = db.GetCollection("ContentAssets").FindById(asset.Id)["Subject"].AsDocument;
                Assert.Equal("ContentSubjects", stored["$ref"].AsString);
                Assert.False(stored.ContainsKey("SubjectName"));
            }
        }

        [Fact]
        public void NullInput_StoresNothing()
        {
            Assert.Null(_store.AddSubject(null));
            Assert.Null(_store.AddAsset(null));
            Assert.Equal(0, _store.AddSubjects(null));
            Assert.Empty(_store.GetAllSubjects());
        }

        [Fact]
        public void Lookups_FindLargeIdsOnly()
        {
            _store.AddSubject(new ContentSubject { SubjectId = Big, SubjectName = "History" });
            _store.AddAsset(new ContentAsset { AssetId = Big, Subject = _store.GetSubjectById(Big) });

            Assert.Equal("History", _store.GetSubjectById(Big).SubjectName);
            Assert.True(_store.SubjectExists(Big));
            Assert.False(_store.SubjectExists(Big + 1));
            Assert.Null(_store.GetSubjectById(Big - 1));
            Assert.Equal(Big, _store.GetAssetById(Big).AssetId);
            Assert.Equal("History", _store.GetAssetById(Big).Subject.SubjectName);
            Assert.True(_store.AssetExists(Big));
            Assert.False(_store.AssetExists(Big + 1));
            Assert.Null(_store.GetAssetById(1));
        }

        [Fact]
        public void Listings_KeepTheNewestPerId()
        {
            _store.AddSubject(new ContentSubject { SubjectId = Big, SubjectName = "old" });
            var subject = _store.AddSubject(new ContentSubject { SubjectId = Big, SubjectName = "new" });
            _store.AddSubject(new ContentSubject { SubjectId = 5, SubjectName = "other" });
            _store.AddAsset(new ContentAsset { AssetId = 9, Subject = subject });
            var newest = _store.AddAsset(new ContentAsset { AssetId = 9, Subject = subject });

            var subjects = _store.GetAllSubjects();
            Assert.Equal(2, subjects.Count);
            Assert.Equal("new", subjects.Single(s => s.SubjectId == Big).SubjectName);
            var assets = _store.GetAllAssets();
            Assert.Equal(newest.Id, assets.Single().Id);
            Assert.Equal("new", assets.Single().Subject.SubjectName);
        }

        [Fact]
        public void DeleteAsset_RemovesEveryCopyOfTheId()
        {
            _store.AddAsset(new ContentAsset { AssetId = Big });
            _store.AddAsset(new ContentAsset { AssetId = Big });
            _store.AddAsset(new ContentAsset { AssetId = 4 });

            Assert.Equal(0, _store.DeleteAsset(0));
            Assert.Equal(2, _store.DeleteAsset(Big));
            Assert.False(_store.AssetExists(Big));
            Assert.True(_store.AssetExists(4));
        }
    }
}
