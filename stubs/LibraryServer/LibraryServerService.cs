// Stand-in for the ElvaRia library server's ILibraryServerService WCF service (net.tcp): the library
// database read from LibraryServerData, and a binary-deletion state machine driven by the calls:
// BeginBinaryDeletion starts (BinaryDeletionStarted), each GetBinaryDeletionStatus processes one record
// (all chapters ready, FileStatus bit 0x01, get 0x10 "deleted"; otherwise 0x08 "failed"), and after the
// last the state is BinaryDeletionCompleted; EndBinaryDeletion before that cancels.
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Client.Controllers;

namespace ElvaRia.Stubs.LibraryServer
{
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class LibraryServerService : ILibraryServerService
    {
        private const int Ready = 0x01, Failed = 0x08, Deleted = 0x10;
        private readonly LibraryServerData _data;
        private readonly object _lock = new object();
        private readonly Queue<int> _pending = new Queue<int>();
        private readonly List<int> _processed = new List<int>();
        private readonly Dictionary<int, LibraryContentDeletionRecordResult> _results = new Dictionary<int, LibraryContentDeletionRecordResult>();
        private LibraryContentDeletionState _state = new LibraryContentDeletionState();

        public LibraryServerService(LibraryServerData data)
        {
            _data = data;
        }

        /// <summary>The operations called, in order ("BeginBinaryDeletion 3,17" ...).</summary>
        public List<string> Calls { get; } = new List<string>();

        private void Log(string call) { lock (_lock) Calls.Add(call); }

        private LibraryServerData.Chapter[] ChaptersOf(int recordId)
        {
            return _data.Chapters.Where(c => c.ParentId == recordId).ToArray();
        }

        private bool All(int recordId, int bit)
        {
            var chapters = ChaptersOf(recordId);
            return chapters.Length > 0 && chapters.All(c => (c.FileStatus & bit) == bit);
        }

        public bool IsBinaryDeletionEnabled() { Log("IsBinaryDeletionEnabled"); return _data.BinaryDeletionEnabled; }

        public bool IsRecordBinaryReadyToDelete(int id) { Log("IsRecordBinaryReadyToDelete " + id); lock (_lock) return All(id, Ready); }

        public bool IsRecordBinaryDeleted(int id) { Log("IsRecordBinaryDeleted " + id); lock (_lock) return All(id, Deleted); }

        public void BeginBinaryDeletion(string ids)
        {
            Log("BeginBinaryDeletion " + ids);
            lock (_lock)
            {
                if (!_data.BinaryDeletionEnabled)
                    throw new FaultException("Binary deletion is disabled.");
                var recordIds = ids == null
                    ? _data.Records.Where(r => All(r.Id, Ready) && !All(r.Id, Deleted)).Select(r => r.Id)
                    : ids.Split(',').Select(int.Parse);
                _pending.Clear();
                foreach (var id in recordIds)
                    _pending.Enqueue(id);
                _state = new LibraryContentDeletionState { ProcessStatus = ProcessStatus.BinaryDeletionStarted };
            }
        }

        public void EndBinaryDeletion()
        {
            Log("EndBinaryDeletion");
            lock (_lock)
            {
                if (_state.ProcessStatus == ProcessStatus.BinaryDeletionStarted)
                {
                    _pending.Clear();
                    _state.ProcessStatus = ProcessStatus.BinaryDeletionCanceled;
                }
            }
        }

        public LibraryContentDeletionState GetBinaryDeletionStatus()
        {
            Log("GetBinaryDeletionStatus");
            lock (_lock)
            {
                if (_state.ProcessStatus == ProcessStatus.BinaryDeletionStarted)
                {
                    if (_pending.Count > 0)
                        Process(_pending.Dequeue());
                    if (_pending.Count == 0)
                        _state.ProcessStatus = ProcessStatus.BinaryDeletionCompleted;
                }
                return _state;
            }
        }

        private void Process(int recordId)
        {
            var record = _data.Records.FirstOrDefault(r => r.Id == recordId);
            bool ready = All(recordId, Ready);
            foreach (var chapter in ChaptersOf(recordId))
                chapter.FileStatus |= ready ? Deleted : Failed;
            _state.CurrentChapterId = ChaptersOf(recordId).Select(c => c.Id).LastOrDefault();
            _state.Message = string.Format("Record {0} {1}", recordId, ready ? "deleted" : "not ready to delete");
            _processed.Add(recordId);
            _results[recordId] = new LibraryContentDeletionRecordResult
            {
                Id = recordId,
                Title = record == null ? null : record.Title,
                Message = _state.Message,
                Status = ready ? ProcessStatus.Completed : ProcessStatus.Failed,
                LastModificationTimeStamp = DateTime.Now.Ticks,
                Chapters = ChaptersOf(recordId).Select(c => new LibraryContentDeletionChapterResult
                {
                    Id = c.Id,
                    Title = c.Title,
                    Status = ready ? ProcessStatus.Completed : ProcessStatus.Failed,
                    FileStatus = (LibraryFileStatus)c.FileStatus
                }).ToArray()
            };
        }

        public LibraryContentDeletionRecordResult GetBinaryDeletionRecordResult(int id)
        {
            Log("GetBinaryDeletionRecordResult " + id);
            lock (_lock)
            {
                LibraryContentDeletionRecordResult result;
                return _results.TryGetValue(id, out result) ? result : new LibraryContentDeletionRecordResult { Id = id };
            }
        }

        /// <summary>The last <paramref name="count"/> processed record ids, newest first.</summary>
        public int[] GetBinaryDeletionProcessedRecordIds(int count)
        {
            Log("GetBinaryDeletionProcessedRecordIds " + count);
            lock (_lock)
                return _processed.AsEnumerable().Reverse().Take(count).ToArray();
        }

        public void ResetBinaryDeletionChaptersFailedStatus()
        {
            Log("ResetBinaryDeletionChaptersFailedStatus");
            lock (_lock)
            {
                foreach (var chapter in _data.Chapters)
                    chapter.FileStatus &= ~Failed;
                foreach (var id in _results.Where(r => r.Value.Status == ProcessStatus.Failed).Select(r => r.Key).ToList())
                {
                    _results.Remove(id);
                    _processed.Remove(id);
                }
            }
        }

        private DatabaseCategoryResult ToResult(LibraryServerData.Category c)
        {
            return new DatabaseCategoryResult { Id = c.Id, ParentId = c.ParentId, Title = c.Title };
        }

        private DatabaseRecordResult ToResult(LibraryServerData.Record r)
        {
            return new DatabaseRecordResult { Id = r.Id, ParentId = r.ParentId, Title = r.Title, ObjectType = r.ObjectType, TrackingCode = r.TrackingCode };
        }

        private DatabaseChapterResult ToResult(LibraryServerData.Chapter c)
        {
            return new DatabaseChapterResult { Id = c.Id, ParentId = c.ParentId, Title = c.Title, FileExtension = c.FileExtension, Checksum = c.Checksum, FileStatus = c.FileStatus };
        }

        public DatabaseCategoryResult GetDatabaseCategory(int id)
        {
            Log("GetDatabaseCategory " + id);
            var category = _data.Categories.FirstOrDefault(c => c.Id == id);
            return category == null ? null : ToResult(category);
        }

        public DatabaseCategoryResult GetDatabaseCategoryChildCategories(int id)
        {
            Log("GetDatabaseCategoryChildCategories " + id);
            var category = _data.Categories.FirstOrDefault(c => c.Id == id);
            if (category == null && id != -1)
                return null;
            var result = category == null ? new DatabaseCategoryResult { Id = -1 } : ToResult(category);
            result.ChildCategories = _data.Categories.Where(c => c.ParentId == id).Select(ToResult).ToArray();
            return result;
        }

        public DatabaseCategoryResult GetDatabaseCategoryChildVideos(int id)
        {
            Log("GetDatabaseCategoryChildVideos " + id);
            var category = _data.Categories.FirstOrDefault(c => c.Id == id);
            if (category == null)
                return null;
            var result = ToResult(category);
            result.ChildRecords = _data.Records.Where(r => r.ParentId == id).Select(ToResult).ToArray();
            return result;
        }

        public DatabaseRecordResult GetDatabaseRecord(int id)
        {
            Log("GetDatabaseRecord " + id);
            var record = _data.Records.FirstOrDefault(r => r.Id == id);
            return record == null ? null : ToResult(record);
        }

        public DatabaseRecordResult GetDatabaseRecordChapters(int id)
        {
            Log("GetDatabaseRecordChapters " + id);
            var record = _data.Records.FirstOrDefault(r => r.Id == id);
            if (record == null)
                return null;
            var result = ToResult(record);
            lock (_lock)
                result.Chapters = ChaptersOf(id).Select(ToResult).ToArray();
            return result;
        }

        public DatabaseChapterResult GetDatabaseChapter(int id)
        {
            Log("GetDatabaseChapter " + id);
            lock (_lock)
            {
                var chapter = _data.Chapters.FirstOrDefault(c => c.Id == id);
                return chapter == null ? null : ToResult(chapter);
            }
        }
    }
}
