using System;
using System.Linq;
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Client.Controllers;
using Xunit;

namespace ElvaRia.Tests.LibraryClient
{
    /// <summary>
    /// The remote library reader and binary-deletion controller over the WCF proxy on the stand-in. The proxy reads its
    /// endpoint ("ILibraryServerServiceEndPoint") from App.config, so this collection runs before any System.Web use.
    /// </summary>
    [Collection(LibraryServerCollection.WcfName)]
    public class RemoteLibraryTests
    {
        // Passed before the WPF parts joined the shared test host: Mono resolves app.config contract names by
        // scanning every loaded assembly's types, which fails on PresentationFramework.
        [Fact]
        public void RemoteLibraryDataReader_reads_the_library_database()
        {
            using (var server = LibraryServerHost.Start(wcf: true))
            using (var services = LibraryServerHost.Services(server))
            {
                ILibraryDataReader reader = new RemoteLibraryDataReader(services);
                Assert.Equal("Science", reader.GetCategory(1).Title);
                Assert.Equal(new[] { 1 }, reader.GetChildCategories(-1).Select(c => c.Id));
                Assert.Equal(new[] { 3, 17 }, reader.GetChildRecords(2).Select(r => r.Id));
                Assert.Equal("AB12", reader.GetRecord(3).TrackingCode);
                Assert.Equal(new[] { "c30", "c31" }, reader.GetChildChapters(3).Select(c => c.Checksum));
                Assert.Equal(LibraryFileStatus.BinaryDeleteRequired | LibraryFileStatus.BinaryDeleted, reader.GetChapter(420).FileStatus);

                Assert.Null(reader.GetRecord(99));
                Assert.Empty(reader.GetChildChapters(99));
                Assert.Empty(reader.GetChildRecords(99));
                Assert.Throws<NotSupportedException>(() => reader.GetRecordIdsByLibraryFileStatus(LibraryFileStatus.BinaryDeleted));
            }
        }

        [Fact]
        public void RemoteLibraryBinaryContentDeletionController_drives_the_deletion_on_the_server()
        {
            using (var server = LibraryServerHost.Start(wcf: true))
            using (var services = LibraryServerHost.Services(server))
            {
                ILibraryContentDeleter deleter = new RemoteLibraryBinaryContentDeletionController(services);
                Assert.True(deleter.IsBinaryDeletionEnabled());
                Assert.True(deleter.IsBinaryReadyToDelete(3));
                Assert.False(deleter.IsBinaryReadyToDelete(17));

                deleter.BeginDeletion(new LibraryContentDeletionState { RecordIds = new[] { 3, 17 } });
                Assert.Contains("BeginBinaryDeletion 3,17", server.Service.Calls);
                Assert.Equal(ProcessStatus.BinaryDeletionStarted, deleter.GetState().ProcessStatus);
                Assert.Equal(ProcessStatus.BinaryDeletionCompleted, deleter.GetState().ProcessStatus);
                deleter.EndDeletion();

                Assert.True(deleter.IsBinaryDeleted(3));
                Assert.Equal(ProcessStatus.Failed, deleter.GetDeletionResult(17).Status);
                Assert.Equal(new[] { 17, 3 }, deleter.GetProcessedRecordIds(5));
                deleter.ResetFailedStatus();
                Assert.Equal(new[] { 3 }, deleter.GetProcessedRecordIds(5));

                deleter.BeginDeletion(new LibraryContentDeletionState());    // no ids: all the server finds ready
                Assert.Equal("BeginBinaryDeletion ", server.Service.Calls.Last());
                Assert.Throws<ArgumentException>(() => deleter.BeginDeletion(null));
                Assert.Throws<NotSupportedException>(() => deleter.Delete(new LibraryContentDeletionState()));
            }
        }
    }
}
