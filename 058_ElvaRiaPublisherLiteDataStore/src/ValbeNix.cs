/*
 * Reads and writes subject and asset records in one LiteDB file, opening and disposing a new
 * database connection on every call. Several documents may share one SubjectId or AssetId. The
 * list methods keep only the document with the largest ObjectId for each number, while single
 * lookups return the first match the query yields. Asset reads and inserts first register a
 * process-wide mapper rule. That rule stores an asset's Subject as a reference into the subject
 * collection, which Include resolves back into a full subject on reads.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ElvaRia.Publisher.LiteDataStore.Models;
using LiteDB;

namespace ElvaRia.Publisher.LiteDataStore
{
    public class ValbeNix
    {
        private const string DbFileName = "MediaStore.db";
        private const string SubjectCollectionName = "ContentSubjects";
        private const string AssetCollectionName = "ContentAssets";

        private readonly string _connectionString;

        public ValbeNix(string dbParentDirectory)
        {
            string dbPath = Path.Combine(dbParentDirectory, DbFileName);
            // For example, a directory "data" gives "filename=data/MediaStore.db;upgrade=true",
            // with the platform's path separator; upgrade=true lets LiteDB convert an older data
            // file format on open.
            _connectionString = string.Format("filename={0};upgrade=true", dbPath);
        }

        public List<ContentSubject> GetAllSubjects()
        {
            using (var db = new LiteDatabase(_connectionString, null))
            {
                // Every document is loaded and grouped in memory; ObjectIds grow as documents are
                // created, so two subjects with SubjectId 7 collapse to the later one.
                return db.GetCollection<ContentSubject>(SubjectCollectionName)
                    .FindAll()
                    .GroupBy(s => s.SubjectId)
                    .Select(g => g.OrderByDescending(y => y.Id).First())
                    .ToList();
            }
        }

        public ContentSubject GetSubjectById(ulong subjectId)
        {
            using (var db = new LiteDatabase(_connectionString, null))
            {
                ILiteCollection<ContentSubject> subjects = db.GetCollection<ContentSubject>(SubjectCollectionName);
                // The index is non-unique because duplicate SubjectIds are allowed; creating it is
                // a no-op once it exists.
                subjects.EnsureIndex(x => x.SubjectId, false);
                // Returns null when no subject has this number.
                return subjects.FindOne(x => x.SubjectId == subjectId);
            }
        }

        public bool SubjectExists(ulong subjectId)
        {
            using (var db = new LiteDatabase(_connectionString, null))
            {
                ILiteCollection<ContentSubject> subjects = db.GetCollection<ContentSubject>(SubjectCollectionName);
                subjects.EnsureIndex(x => x.SubjectId, false);
                return subjects.Exists(x => x.SubjectId == subjectId);
            }
        }

        public List<ContentAsset> GetAllAssets()
        {
            // The rule is set before the database is opened, because a LiteDatabase given a null
            // mapper uses BsonMapper.Global.
            BsonMapper.Global.Entity<ContentAsset>().DbRef(x => x.Subject, SubjectCollectionName);
            using (var db = new LiteDatabase(_connectionString, null))
            {
                // Include swaps each stored reference for the subject document loaded from
                // ContentSubjects before grouping keeps the largest ObjectId per AssetId.
                return db.GetCollection<ContentAsset>(AssetCollectionName)
                    .Include(x => x.Subject)
                    .FindAll()
                    .GroupBy(a => a.AssetId)
                    .Select(g => g.OrderByDescending(y => y.Id).First())
                    .ToList();
            }
        }

        public ContentAsset GetAssetById(ulong assetId)
        {
            BsonMapper.Global.Entity<ContentAsset>().DbRef(x => x.Subject, SubjectCollectionName);
            using (var db = new LiteDatabase(_connectionString, null))
            {
                ILiteCollection<ContentAsset> assets = db.GetCollection<ContentAsset>(AssetCollectionName);
                assets.EnsureIndex(x => x.AssetId, false);
                // Include is needed here too, or Subject comes back holding only its Id.
                return assets.Include(x => x.Subject).FindOne(a => a.AssetId == assetId);
            }
        }

        public bool AssetExists(ulong assetId)
        {
            using (var db = new LiteDatabase(_connectionString, null))
            {
                ILiteCollection<ContentAsset> assets = db.GetCollection<ContentAsset>(AssetCollectionName);
                // No mapper rule is needed, since only AssetId is queried.
                assets.EnsureIndex(x => x.AssetId, false);
                return assets.Exists(x => x.AssetId == assetId);
            }
        }

        public ContentSubject AddSubject(ContentSubject subject)
        {
            if (subject == null)
            {
                return null;
            }

            using (var db = new LiteDatabase(_connectionString, null))
            {
                ILiteCollection<ContentSubject> subjects = db.GetCollection<ContentSubject>(SubjectCollectionName);
                // Insert fills in a new ObjectId for an empty Id; the document is then read back
                // so the caller gets the stored form.
                BsonValue id = subjects.Insert(subject);
                return subjects.FindById(id);
            }
        }

        public int AddSubjects(List<ContentSubject> subjects)
        {
            if (subjects == null)
            {
                return 0;
            }

            using (var db = new LiteDatabase(_connectionString, null))
            {
                // Returns how many subjects were inserted.
                return db.GetCollection<ContentSubject>(SubjectCollectionName).Insert(subjects);
            }
        }

        public ContentAsset AddAsset(ContentAsset asset)
        {
            if (asset == null)
            {
                return null;
            }

            // With the reference rule, only the subject's Id is written, so the subject needs its
            // own stored document for later Include calls to resolve it. The returned asset is
            // read without Include and carries just that Id.
            BsonMapper.Global.Entity<ContentAsset>().DbRef(x => x.Subject, SubjectCollectionName);
            using (var db = new LiteDatabase(_connectionString, null))
            {
                ILiteCollection<ContentAsset> assets = db.GetCollection<ContentAsset>(AssetCollectionName);
                BsonValue id = assets.Insert(asset);
                return assets.FindById(id);
            }
        }

        public int DeleteAsset(ulong assetId)
        {
            // Zero is treated as no asset, and the file is not opened.
            if (assetId == 0)
            {
                return 0;
            }

            using (var db = new LiteDatabase(_connectionString, null))
            {
                // Removes every document with this AssetId and returns the count; the referenced
                // subjects stay in place.
                return db.GetCollection<ContentAsset>(AssetCollectionName).DeleteMany(a => a.AssetId == assetId);
            }
        }
    }
}
