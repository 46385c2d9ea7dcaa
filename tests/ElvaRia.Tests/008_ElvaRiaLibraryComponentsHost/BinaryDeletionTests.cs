using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Host;
using ElvaRia.Library.Components.Host.Controllers;
using ElvaRia.Library.Components.Host.Controllers.LibraryBinaryDeletion;
using ElvaRia.Library.Components.Host.Controllers.LibraryContentValidator;
using ElvaRia.Tests.UploadComponents;
using Xunit;

namespace ElvaRia.Tests.LibraryHost
{
    /// <summary>
    /// The deletion process on real binaries, backup copies (backupconfig.ini in the library-server folder)
    /// and report files; the library rows are in memory (the Jet steps do not run under Mono).
    /// </summary>
    [Collection("ElvaRiaLibraryRegistry")]
    public class BinaryDeletionTests : IDisposable
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), "t008d_" + Guid.NewGuid().ToString("N"));
        private readonly RegistryValues library = new RegistryValues(@"SOFTWARE\ElvaRia\ElvaRia Library", "LibraryServerAppPath");

        public void Dispose()
        {
            library.Dispose();
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        private class Enumerator : List<int>, ILibraryRecordEnumerator
        {
            private int index = -1;
            public string DatabaseFilePath { get; set; }
            public int Current { get { return this[index]; } }
            object IEnumerator.Current { get { return Current; } }
            public bool MoveNext() { return ++index < Count; }
            public void Reset() { index = -1; }
            public void Dispose() { }
        }

        private class Writer : ILibraryDataWriter
        {
            public MemoryLibrary Library;
            private LibraryChapterData Chapter(int id) { return Library.GetChapter(id); }
            public void AddChapterFileStatus(int chapterId, LibraryFileStatus fileStatus) { Chapter(chapterId).FileStatus |= fileStatus; }
            public void RemoveChapterFileStatus(int chapterId, LibraryFileStatus fileStatus) { Chapter(chapterId).FileStatus &= ~fileStatus; }
            public void UpdateChapterFileStatus(int chapterId, LibraryFileStatus fileStatus) { Chapter(chapterId).FileStatus = fileStatus; }
            public void UpdateChapterChecksum(int chapterId, string checksum) { Chapter(chapterId).Checksum = checksum; }
            public void RemoveAllChaptersFileStatus(LibraryFileStatus fileStatus) { Library.Chapters.ForEach(c => c.FileStatus &= ~fileStatus); }
        }

        private class ChaptersFailFor2 : MemoryLibrary, ILibraryDataReader
        {
            LibraryChapterData[] ILibraryDataReader.GetChildChapters(int recordId) { if (recordId == 2) throw new IOException("read failed"); return GetChildChapters(recordId); }
        }

        private string Write(string folder, string name, byte value)
        {
            string path = Path.Combine(dir, folder, "Files", name);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllBytes(path, Enumerable.Repeat(value, 500).ToArray());
            return path;
        }

        [Fact]
        public void Chapters_with_an_identical_backup_are_deleted_and_reported()
        {
            string binaryDir = Path.Combine(dir, "Data") + Path.DirectorySeparatorChar;
            string kept = Write("Data", "31.mp4", 1), deleted = Write("Data", "30.mp4", 1);
            Write("Backup", "30.mp4", 1);
            Write("Backup", "31.mp4", 2);
            File.WriteAllLines(Path.Combine(dir, "backupconfig.ini"), new[] { "TargetPath=" + Path.Combine(dir, "Backup"), "Schedule=true", "ScheduleFrequency=Weekly" });
            library.Set("LibraryServerAppPath", dir);

            var rows = new ChaptersFailFor2();
            rows.Records.Add(new LibraryRecordData { Id = 2, Title = "Broken", ObjectType = 1 });    // its failure does not stop record 3
            rows.Records.Add(new LibraryRecordData { Id = 3, Title = "Atoms", ObjectType = 1 });
            rows.Chapters.Add(new LibraryChapterData { Id = 30, ParentId = 3, Title = "One", FileExtension = ".mp4",
                FileStatus = LibraryFileStatus.BinaryExists | LibraryFileStatus.InitialFinalized | LibraryFileStatus.MasterMediaFileSizeExceedLimit });
            rows.Chapters.Add(new LibraryChapterData { Id = 31, ParentId = 3, Title = "Two", FileExtension = ".mp4", FileStatus = LibraryFileStatus.BinaryExists });

            var services = new ServiceContainer();
            services.AddService(typeof(ElvaRia.Upload.Components.IDisplayer), new ConsoleDisplayer());
            services.AddService(typeof(ILibraryDataReader), rows);
            services.AddService(typeof(ILibraryDataWriter), new Writer { Library = rows });
            services.AddService(typeof(ILibraryRecordEnumerator), new Enumerator { 2, 3 });
            services.AddService(typeof(IBackupManager), new LibraryLocalBackupManager(services));
            services.AddService(typeof(ILibraryDataRemover), new LibraryDataRemover(services) { BinaryDirPath = binaryDir });
            services.AddService(typeof(ILibraryContentValidator), new LibraryContentBinaryBackupValidator(services) { BinaryDirPath = binaryDir });
            var reporter = new LibraryBinaryContentDeletionReportController(services) { BinaryDirPath = binaryDir };
            services.AddService(typeof(ILibraryContentDeletionReporter), reporter);

            IDeletionProcessor process = new LibraryBinaryContentDeletionProcess(services);
            var aborted = new List<int>();
            process.RecordChapterDeletionAborted += (s, e) => aborted.Add(e.ChapterId);
            process.Run(new LibraryContentDeletionState());

            Assert.False(File.Exists(deleted));
            Assert.True(File.Exists(kept));
            Assert.Equal(new[] { 31 }, aborted);
            Assert.Equal(LibraryFileStatus.InitialFinalized | LibraryFileStatus.BinaryBackupContent | LibraryFileStatus.DeletedByProcedure, rows.GetChapter(30).FileStatus);
            Assert.Equal(LibraryFileStatus.BinaryExists, rows.GetChapter(31).FileStatus);

            reporter.Dispose();    // cached reports go to their files
            Assert.True(File.Exists(Path.Combine(binaryDir, "Temp", "ServiceIPC", "BinaryDeletion", "Report", "3.json")));
            ILibraryContentDeletionReporter reader = new LibraryBinaryContentDeletionReportController(services) { BinaryDirPath = binaryDir };
            LibraryContentDeletionRecordResult report = reader.GetRecordResult(new LibraryRecordData { Id = 3 });
            Assert.Equal("Atoms", report.Title);
            Assert.Equal(ProcessStatus.ProcessingError, report.Status);
            Assert.Equal(new[] { ProcessStatus.Completed, ProcessStatus.ProcessingError }, report.Chapters.OrderBy(c => c.Id).Select(c => c.Status).ToArray());
        }

        [Fact]
        public void Backup_settings_come_from_backupconfig_ini_in_the_library_server_folder()
        {
            Directory.CreateDirectory(dir);
            library.Set("LibraryServerAppPath", dir);
            IBackupManager manager = new LibraryLocalBackupManager(null);
            Assert.Throws<FileNotFoundException>(() => manager.GetConfiguration());

            File.WriteAllLines(Path.Combine(dir, "backupconfig.ini"), new[] { "TargetPath=  E:\\Backup  ", "Schedule=yes", "ScheduleFrequency=Monthly", "ScheduleTime=2020-01-02 03:04", "Other=1" });
            BackupConfiguration configuration = manager.GetConfiguration();
            Assert.Equal("E:\\Backup", configuration.TargetDirPath);
            Assert.False(configuration.Scheduled);
            Assert.Equal(ScheduleFrequency.Monthly, configuration.ScheduleFrequency);
            Assert.Equal(new DateTime(2020, 1, 2, 3, 4, 0), configuration.ScheduleTime);
            Assert.Null(configuration.LastCompleteTime);

            library.Set("LibraryServerAppPath", "");
            Assert.Throws<DirectoryNotFoundException>(() => manager.GetConfiguration());
        }
    }
}
