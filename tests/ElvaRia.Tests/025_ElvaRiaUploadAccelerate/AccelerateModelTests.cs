using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Threading;
using ElvaRia.Upload.Accelerate;
using ElvaRia.Upload.Accelerate.Controllers;
using ElvaRia.Upload.Components.Controller.Database;
using Microsoft.Win32;
using Xunit;

namespace ElvaRia.Tests.UploadAccelerate
{
    public class AccelerateModelTests
    {
        [Fact]
        public void FileUri_writes_the_file_address_and_reads_it_back()
        {
            var checksum = Guid.NewGuid();
            var written = new RepositoryFileInfo { FilePath = "/library/Files/7.mp4", RepositoryType = RepositoryTypes.Library, Location = DataLocations.MP4_720, Checksum = checksum };
            var read = new RepositoryFileInfo { FileUri = written.FileUri };

            Assert.Equal("/library/Files/7.mp4", read.FilePath);
            Assert.Equal(RepositoryTypes.Library, read.RepositoryType);
            Assert.Equal(DataLocations.MP4_720, read.Location);
            Assert.Equal(checksum, read.Checksum);
        }

        [Fact]
        public void FileUri_falls_back_on_values_it_cannot_read_and_refuses_other_schemes()
        {
            var read = new RepositoryFileInfo { FileUri = new Uri("file:///library/7.mp4?repository=Nowhere&checksum=zz") };
            Assert.Equal(RepositoryTypes.Unknown, read.RepositoryType);
            Assert.Equal(DataLocations.Primary, read.Location);
            Assert.Equal(Guid.Empty, read.Checksum);

            Assert.Throws<FormatException>(() => new RepositoryFileInfo { FileUri = new Uri("http://127.0.0.1/7.mp4") });
        }

        [Fact]
        public void The_sample_videos_are_an_avi_and_a_wmv()
        {
            ISampleDataManager samples = SampleDataManagerFactory.CreateLocalManager(null);
            using (var avi = new BinaryReader(samples.GetAviDataSample()))
                Assert.Equal("RIFF", new string(avi.ReadChars(4)));
            using (var wmv = samples.GetWmvDataSample())
                Assert.Equal(0x30, wmv.ReadByte()); // the ASF header object's GUID starts 30 26 B2 75
        }

        [Fact]
        public void Hardware_encoding_is_read_from_the_Intel_encoder_key()
        {
            const string key = @"Software\Intel\Media SDK Sample Filters\H264 Encoder";
            ICodecInfoManager codecs = CodecInfoManagerFactory.CreateIntelCodecInfoManager(null);
            Registry.CurrentUser.DeleteSubKeyTree(key, false);
            Assert.False(codecs.HardwareAccelerationEnabled);
            try
            {
                using (var k = Registry.CurrentUser.CreateSubKey(key)) k.SetValue("IsHWMfxLib", 1);
                Assert.True(codecs.HardwareAccelerationEnabled);
                using (var k = Registry.CurrentUser.CreateSubKey(key)) k.SetValue("IsHWMfxLib", 0);
                Assert.False(codecs.HardwareAccelerationEnabled);
            }
            finally
            {
                Registry.CurrentUser.DeleteSubKeyTree(key, false);
            }
            Assert.ThrowsAny<Exception>(() => codecs.HardwareAccelerationEnabled = true);
        }
    }

    public class ProgressCalculatorTests : IDisposable
    {
        private readonly ServiceContainer services = new ServiceContainer();
        private readonly FileSearchProgress search = new FileSearchProgress();
        private readonly Reports reports = new Reports();
        private readonly List<ProgressEventArgs> raised = new List<ProgressEventArgs>();

        public ProgressCalculatorTests()
        {
            // Records 5, 8 and 12; chapter 21 belongs to record 8.
            services.AddService(typeof(ILibraryInfoManager), new Catalogue().Add(5, 20).Add(8, 21).Add(12, 22));
            services.AddService(typeof(FileSearchProgress), search);
            services.AddService(typeof(ISyncReportManager), reports);
        }

        public void Dispose() { services.Dispose(); }

        private void Record(object sender, ProgressEventArgs e) { lock (raised) raised.Add(e); }

        [Fact]
        public void Search_progress_counts_the_records_before_the_current_one()
        {
            IProgressCalculator calculator = ProgressCalculatorFactory.CreateProgresCalculatorBySearchProgress(services);
            calculator.ProcessProgressed += Record;

            search.LastResult = new RepositoryFileInfo { FilePath = "/x/20.mp4" };
            Assert.Empty(raised); // nothing until RaiseEvent is on

            calculator.RaiseEvent = true;
            search.LastResult = new RepositoryFileInfo { FilePath = "/x/21.mp4" };
            search.SearchState = FileSearchStates.Searching; // raises nothing
            search.SearchState = FileSearchStates.Completed;

            Assert.Equal(2, raised.Count);
            Assert.Equal(new[] { 1, 3 }, new[] { raised[0].CurrentProgress, raised[0].TotalProgress });
            Assert.Equal(ProgressEventArgs.States.Running, raised[0].State);
            Assert.Equal(new[] { 3, 3 }, new[] { raised[1].CurrentProgress, raised[1].TotalProgress });
            Assert.Equal(ProgressEventArgs.States.Completed, raised[1].State);
        }

        private ProgressEventArgs Next(int count)
        {
            for (int i = 0; i < 100 && raised.Count < count; i++) Thread.Sleep(50);
            lock (raised) return raised.Count >= count ? raised[count - 1] : null;
        }

        [Fact]
        public void Sync_report_progress_polls_the_completed_records()
        {
            IProgressCalculator calculator = ProgressCalculatorFactory.CreateProgressCalculatorBySyncReport(services, 50);
            calculator.ProcessProgressed += Record;
            calculator.RaiseEvent = true;
            try
            {
                search.SearchState = FileSearchStates.Searching;
                var first = Next(1);
                Assert.Equal(ProgressEventArgs.States.Running, first.State); // 0 completed still counts as running
                Assert.Equal(0, first.CurrentProgress);

                reports.Completed = 3;
                var last = Next(2);
                Assert.Equal(ProgressEventArgs.States.Completed, last.State);
                Assert.Equal(3, last.TotalProgress);
            }
            finally
            {
                calculator.RaiseEvent = false;
            }
        }
    }
}
