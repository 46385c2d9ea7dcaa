using System;
using System.Collections.Generic;
using System.Linq;
using ElvaRia.Upload.Accelerate;
using ElvaRia.Upload.Accelerate.DataContracts;

namespace ElvaRia.Tests.UploadAccelerate
{
    /// <summary>The library catalogue the callers give the accelerator: chapter id -> record id.</summary>
    public class Catalogue : ILibraryInfoManager
    {
        public Dictionary<int, LibraryVideoChapterInfo> Chapters { get; } = new Dictionary<int, LibraryVideoChapterInfo>();

        public Catalogue Add(int recordId, params int[] chapterIds)
        {
            foreach (int id in chapterIds)
                Chapters[id] = new LibraryVideoChapterInfo { Id = id, Record = new LibraryVideoInfo { Id = recordId } };
            return this;
        }

        public void InitializeData() { }
        public int GetRecordId(int chapterId) { return Chapters.ContainsKey(chapterId) ? Chapters[chapterId].Record.Id : -1; }
        public Guid GetChapterChecksum(int chapterId) { return Guid.Empty; }
        public IDictionary<int, LibraryVideoChapterInfo> GetChapters() { return Chapters; }
        public IEnumerable<int> GetRecordIds() { return Chapters.Values.Select(c => c.Record.Id).Distinct().OrderBy(i => i).ToList(); }
        public Guid GetDataStamp() { return Guid.Empty; }
    }

    /// <summary>Keeps the reports it is given; the number of completed records is set by the test.</summary>
    public class Reports : ISyncReportManager
    {
        public List<SyncReport> Saved { get; } = new List<SyncReport>();
        public int Completed { get; set; }

        public void SaveReport(SyncReport report) { lock (Saved) Saved.Add(report); }
        public List<SyncReport> GetReports(int recordId) { return Saved; }
        public List<int> GetCompletedRecords() { return new List<int>(); }
        public int GetNumberOfCompletedRecords() { return Completed; }
    }

    public class Log : ILogWriter
    {
        public List<string> Lines { get; } = new List<string>();

        public void WriteLine(string format, params object[] args) { lock (Lines) Lines.Add(string.Format(format, args)); }
        public void WriteError(Exception ex, string message, string traceCode) { lock (Lines) Lines.Add(message + " " + ex); }
    }
}
