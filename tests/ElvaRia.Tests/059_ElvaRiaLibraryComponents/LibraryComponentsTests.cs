using System;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Json;
using System.Text;
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Controllers;
using Xunit;

namespace ElvaRia.Tests.LibraryComponents
{
    public class LibraryComponentsTests
    {
        private static string ToJson<T>(T value)
        {
            using (var stream = new MemoryStream())
            {
                new DataContractJsonSerializer(typeof(T)).WriteObject(stream, value);
                return Encoding.UTF8.GetString(stream.ToArray());
            }
        }

        private static T FromJson<T>(string json)
        {
            using (var stream = new MemoryStream(Encoding.UTF8.GetBytes(json)))
                return (T)new DataContractJsonSerializer(typeof(T)).ReadObject(stream);
        }

        [Fact]
        public void LibraryData_BecomesWireDtosWithContractNames()
        {
            var record = new LibraryRecordData { Id = 7, ParentId = 2, Title = "Volcanoes", ObjectType = 1, TrackingCode = "TC7", Chapters = new[] { new LibraryChapterData() } };
            var json = ToJson(LibraryDataConverter.ConvertToDatabaseResultResultArray(new[] { record }));
            Assert.Equal("[{\"chapters\":null,\"id\":7,\"objectType\":1,\"parentId\":2,\"title\":\"Volcanoes\",\"trackingCode\":\"TC7\"}]", json);

            var chapter = new LibraryChapterData { Id = 9, FileStatus = (LibraryFileStatus)0x10000005, Checksum = "ab" };
            Assert.Equal(0x10000005, LibraryDataConverter.ConvertToDatabaseChapterResult(chapter).FileStatus);
            Assert.Empty(LibraryDataConverter.ConvertToDatabaseCategoryResultArray(null));
        }

        [Fact]
        public void WireDtos_BecomeLibraryDataWithUndefinedStatusBitsMasked()
        {
            var chapters = FromJson<DatabaseChapterResult[]>("[{\"id\":9,\"parentId\":7,\"title\":\"Part 1\",\"checksum\":\"ab\",\"fileExtension\":\".mp4\",\"fileStatus\":" + 0x10004001 + "}]");
            var chapter = DatabaseResultConverter.ConvertToLibraryChapterDataArray(chapters).Single();
            Assert.Equal(LibraryFileStatus.ReadyToDelete | LibraryFileStatus.FilesDeleted, chapter.FileStatus);
            Assert.Equal(".mp4", chapter.FileExtension);
            Assert.Empty(DatabaseResultConverter.ConvertToLibraryRecordDataArray(new DatabaseRecordResult[0]));
        }

        [Fact]
        public void DeletionState_TravelsWithStatusName()
        {
            var state = new LibraryContentDeletionState { CurrentChapterId = 3, Message = "done", ProcessStatus = ProcessStatus.BinaryDeletionCompleted };
            var json = ToJson(state);
            Assert.Contains("\"status\":\"BinaryDeletionCompleted\"", json);
            var back = FromJson<LibraryContentDeletionState>(json);
            Assert.Equal(ProcessStatus.BinaryDeletionCompleted, back.ProcessStatus);
            Assert.Equal(3, back.CurrentChapterId);

            back.ProcessStatusName = "NoSuchStatus";
            Assert.Equal(ProcessStatus.BinaryDeletionCompleted, back.ProcessStatus);
        }

        [Fact]
        public void DeletionCategory_KeepsEveryChildCategory()
        {
            var category = FromJson<LibraryContentDeletionCategoryResult>("{\"id\":1,\"title\":\"Science\",\"categories\":[{\"id\":2,\"title\":\"Physics\"},{\"id\":3,\"title\":\"Biology\"}]}");
            string json = ToJson(category);
            Assert.Contains("\"id\":2", json);
            Assert.Contains("\"id\":3", json);
        }

        [Fact]
        public void FinishedDeletionMask_CatchesOnlyTheFinishedStates()
        {
            var mask = ProcessStatus.BinaryDeletionCompleted | ProcessStatus.BinaryDeletionFailed | ProcessStatus.BinaryDeletionCanceling | ProcessStatus.BinaryDeletionCanceled;
            var caught = Enum.GetValues(typeof(ProcessStatus)).Cast<ProcessStatus>().Where(s => (s & mask) > 0).Select(s => s.ToString());
            Assert.Equal(new[] { "BinaryDeletionCanceling", "BinaryDeletionCanceled", "BinaryDeletionCompleted", "BinaryDeletionFailed" }, caught);
        }

        [Fact]
        public void SsoAndOnlineUrls_SaveAndLoadAsSsoUrlDocuments()
        {
            var stream = new MemoryStream();
            XmlFormatter.Save(new OnlineUrl { Source = OnlineUrlSources.ONLINE, Url = "https://play.example/v/1" }, stream);
            Assert.Contains("<ssoUrl ", Encoding.UTF8.GetString(stream.ToArray()));
            stream.Position = 0;
            Assert.Equal(OnlineUrlSources.ONLINE, XmlFormatter.Load<OnlineUrl>(stream).Source);

            var sso = XmlFormatter.Load<SsoUrl>(new MemoryStream(Encoding.UTF8.GetBytes("<ssoUrl available=\"true\" url=\"https://sso.example/\" />")));
            Assert.True(sso.Available);
            Assert.Equal("https://sso.example/", sso.Url);
        }
    }
}
