using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml.Linq;
using System.Xml.Serialization;
using ElvaRia.Library.DownloadService;
using Xunit;

namespace ElvaRia.Tests.DownloadServiceContracts
{
    public class DownloadServiceContractTests
    {
        // Every value that 010's managers and tasks assign to ProcessProgress.Status.
        public static TheoryData<ProcessStatus> HostStatuses => new TheoryData<ProcessStatus>
        {
            ProcessStatus.Waiting | ProcessStatus.Step1, ProcessStatus.Pending | ProcessStatus.IsQueued,
            ProcessStatus.InProcess | ProcessStatus.Waiting | ProcessStatus.Normal, ProcessStatus.Aborting, ProcessStatus.Canceled,
            ProcessStatus.Abort, ProcessStatus.Running, ProcessStatus.RunningPostResolutionTask, ProcessStatus.Running | ProcessStatus.Aborted,
            ProcessStatus.Working, ProcessStatus.Error, ProcessStatus.WorkDone, ProcessStatus.Packaging, ProcessStatus.WorkComplete,
            ProcessStatus.PackagingCancelled, ProcessStatus.PackagingError, ProcessStatus.HandleBegin, ProcessStatus.DownloadCancelled,
            ProcessStatus.Started, ProcessStatus.Completed, ProcessStatus.Ended | ProcessStatus.Failure, ProcessStatus.Succeeded,
            ProcessStatus.Running | ProcessStatus.Installing, ProcessStatus.Succeeded | ProcessStatus.Installing,
            ProcessStatus.Installing | ProcessStatus.Failed, ProcessStatus.Installing | ProcessStatus.Cancelled,
            ProcessStatus.Starting | ProcessStatus.Downloading, ProcessStatus.Failed | ProcessStatus.Downloading,
            ProcessStatus.Downloading | ProcessStatus.Succeeded, ProcessStatus.Running | ProcessStatus.Downloading,
            ProcessStatus.Downloading | ProcessStatus.Cancelled, ProcessStatus.QuequeItemDownloading, ProcessStatus.QuequeItemError,
            ProcessStatus.QuequeItemDownloaded, ProcessStatus.QueueItemInstalling, ProcessStatus.QueueItemInstalled,
            ProcessStatus.QueueItemCancel, ProcessStatus.QueueItemWithError, ProcessStatus.QuequeItemCancelled, ProcessStatus.QueuedForDownload,
        };

        [Theory]
        [MemberData(nameof(HostStatuses), DisableDiscoveryEnumeration = true)]
        public void ProgressCrossesWcfWithEveryHostStatus(ProcessStatus status)
        {
            var serializer = new DataContractSerializer(typeof(ProcessProgress));
            var stream = new MemoryStream();
            serializer.WriteObject(stream, new ProcessProgress { Status = status, Message = "m", Progress = 42.5 });
            stream.Position = 0;

            var copy = (ProcessProgress)serializer.ReadObject(stream);

            Assert.Equal(status, copy.Status);
            Assert.Equal(42.5, copy.Progress);
        }

        private static bool Has(ProcessStatus value, ProcessStatus flag) => (value & flag) == flag;

        private static bool CountsAsDone(ProcessStatus s) =>
            ((s & ProcessStatus.All_Downloaded) > 0 || (s & ProcessStatus.All_Deployed) > 0) && (s & ProcessStatus.None_Error) > 0;

        [Fact]
        public void StatusFlagsKeepTheRulesTheHostAndClientsTestFor()
        {
            Assert.True(Has(ProcessStatus.DownloadCancelled, ProcessStatus.Downloading | ProcessStatus.Cancelled));
            Assert.True(Has(ProcessStatus.QuequeItemCancelled, ProcessStatus.QueueItemForceToStop | ProcessStatus.QueueItemForceCancel));

            var queueBits = ProcessStatus.Waiting | ProcessStatus.IsQueued | ProcessStatus.InProcess;
            foreach (ProcessStatus running in HostStatuses.Cast<object[]>().Select(row => (ProcessStatus)row[0]))
            {
                bool isNewTask = running == (ProcessStatus.Waiting | ProcessStatus.Step1) || running == (ProcessStatus.Pending | ProcessStatus.IsQueued)
                    || running == (ProcessStatus.InProcess | ProcessStatus.Waiting | ProcessStatus.Normal);
                Assert.Equal(isNewTask, (running & queueBits) != 0);
                bool isFinalSuccess = running == ProcessStatus.WorkComplete || running == ProcessStatus.QueueItemInstalled
                    || running == (ProcessStatus.Succeeded | ProcessStatus.Installing);
                Assert.Equal(isFinalSuccess, CountsAsDone(running));
            }

            Assert.Equal(ProductTypes.MediaStore, ProductTypes.HostedCollection);
            Assert.Equal(ProductTypes.Exchange, ProductTypes.MasterVideo);
            Assert.Equal(ProductTypes.Workspace, ProductTypes.Worksapce);
        }

        [Fact]
        public void RecordContentIsSavedAsRecordContentXmlWithoutIgnoredMembers()
        {
            var record = new RecordContent { RemoteId = "r1", Title = "T", Size = 5, SeriesName = "S", TrackingCode = "hidden", LocalId = 9 };
            var writer = new StringWriter();
            new XmlSerializer(typeof(RecordContent)).Serialize(writer, record);

            var root = XElement.Parse(writer.ToString());

            Assert.Equal("recordContent", root.Name.LocalName);
            Assert.Equal("r1", (string)root.Attribute("remoteId"));
            Assert.Equal("S", (string)root.Attribute("series"));
            Assert.DoesNotContain("hidden", writer.ToString());
            var copy = (RecordContent)new XmlSerializer(typeof(RecordContent)).Deserialize(new StringReader(writer.ToString()));
            Assert.Equal(5, copy.Size);
        }

        [Fact]
        public void GetValueGivesDefaultForDbNullAndThrowsForAnotherType()
        {
            var table = new DataTable();
            table.Columns.Add("n", typeof(int));
            table.Rows.Add(DBNull.Value);
            table.Rows.Add(7);
            var reader = table.CreateDataReader();

            reader.Read();
            Assert.Equal(0, reader.GetValue<int>(0));
            reader.Read();
            Assert.Equal(7, reader.GetValue<int>(0));
            Assert.Throws<InvalidCastException>(() => reader.GetValue<long>(0));
        }
    }
}
