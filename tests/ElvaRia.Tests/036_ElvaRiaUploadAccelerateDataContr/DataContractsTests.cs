using System;
using System.IO;
using System.Runtime.Serialization;
using System.ServiceModel;
using ElvaRia.Upload.Accelerate.DataContracts;
using Xunit;

namespace ElvaRia.Tests.AccelerateDataContracts
{
    [ServiceContract]
    public interface ITestFileDataService
    {
        [OperationContract]
        LibraryDataMessageContract SaveLibraryCacheData(LibraryDataMessage message);
    }

    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single)]
    public class TestFileDataService : ITestFileDataService
    {
        public string Received;

        public LibraryDataMessageContract SaveLibraryCacheData(LibraryDataMessage message)
        {
            using (message)
            {
                var text = new StreamReader(message.DataStream).ReadToEnd();
                Received = message.ID + message.Extension + message.Resolution + message.Encrypted + message.Checksum + text;
                return new LibraryDataMessageContract { Exists = true, Size = text.Length };
            }
        }
    }

    public class DataContractsTests
    {
        private static T RoundTrip<T>(T value)
        {
            var serializer = new DataContractSerializer(typeof(T));
            var stream = new MemoryStream();
            serializer.WriteObject(stream, value);
            stream.Position = 0;
            return (T)serializer.ReadObject(stream);
        }

        [Fact]
        public void SearchProgressWithItsNextFileCrossesTheWire()
        {
            var progress = RoundTrip(new RemoteFileSearchProgress
            {
                Activity = "searching",
                SearchState = RemoteFileSearchStates.Completed,
                LastResult = new LibraryOnlineFileInfo { Uri = new Uri("http://127.0.0.1/a.mp4"), Checksum = Guid.NewGuid(), Size = 10, Resolution = FileResolutions.MP4_720, LocalCacheResolution = FileResolutions.None, Id = 4, Encrypted = true, Duration = 9 },
            });

            Assert.Equal(RemoteFileSearchStates.Completed, progress.SearchState);
            Assert.Equal(FileResolutions.None, progress.LastResult.LocalCacheResolution);
            Assert.Equal(4, progress.LastResult.Id);
            Assert.True(FileResolutions.None < FileResolutions.WMV_300);
        }

        [Fact]
        public void SyncReportsCarryTheBitsThatTheReportManagerCounts()
        {
            var report = RoundTrip(new SyncReport { ChapterId = 3, Resolution = FileResolutions.MP4_480, ReportType = SyncReportTypes.VsmUploadSuccess, Message = "m" });
            Assert.Equal(SyncReportTypes.VsmUploadSuccess, report.ReportType);

            foreach (var archived in new[] { SyncReportTypes.Archived, SyncReportTypes.ArchiveSuccess, SyncReportTypes.ConvertSuccessfully })
                Assert.True(archived.HasFlag(SyncReportTypes.Operation | SyncReportTypes.Archive) && !archived.HasFlag(SyncReportTypes.Sync));
            foreach (var synced in new[] { SyncReportTypes.UploadSuccessfully, SyncReportTypes.VsmUploadSuccess })
                Assert.True(synced.HasFlag(SyncReportTypes.Operation | SyncReportTypes.Sync) && !synced.HasFlag(SyncReportTypes.Archive));
            foreach (var other in new[] { SyncReportTypes.Available, SyncReportTypes.MediaFileConversionFailed, SyncReportTypes.MediaFileConversionSucceeded, SyncReportTypes.video_detection__upload__failed, SyncReportTypes.video_detection__upload__completed })
                Assert.False(other.HasFlag(SyncReportTypes.Operation));

            var notice = RoundTrip(new NotificationInfo { ClientID = Guid.NewGuid(), DataStamp = Guid.NewGuid(), Time = new DateTime(2020, 1, 2) });
            Assert.Equal(new DateTime(2020, 1, 2), notice.Time);
        }

        [Fact]
        public void LibraryFileStreamsWithItsHeadersOverNetTcp()
        {
            var service = new TestFileDataService();
            var binding = new NetTcpBinding(SecurityMode.None) { TransferMode = TransferMode.Streamed };
            var address = "net.tcp://127.0.0.1:28712/filedata";
            var host = new ServiceHost(service);
            host.AddServiceEndpoint(typeof(ITestFileDataService), binding, address);
            host.Open();
            try
            {
                var factory = new ChannelFactory<ITestFileDataService>(binding, address);
                var checksum = Guid.NewGuid();
                var answer = factory.CreateChannel().SaveLibraryCacheData(new LibraryDataMessage
                {
                    ID = 7, Extension = ".mp4", Resolution = "mp4 480", Encrypted = true, Checksum = checksum, Length = 5,
                    DataStream = new MemoryStream(new byte[] { 104, 101, 108, 108, 111 }),
                });
                factory.Close();

                Assert.True(answer.Exists);
                Assert.Equal(5, answer.Size);
                Assert.Equal("7.mp4mp4 480True" + checksum + "hello", service.Received);
            }
            finally
            {
                host.Abort();
            }
        }

        [Fact]
        public void DisposingTheMessageTwiceClosesTheStreamOnce()
        {
            var stream = new MemoryStream(new byte[3]);
            var message = new LibraryDataMessage { DataStream = stream };

            message.Dispose();
            message.Dispose();

            Assert.Null(message.DataStream);
            Assert.False(stream.CanRead);
        }
    }
}
