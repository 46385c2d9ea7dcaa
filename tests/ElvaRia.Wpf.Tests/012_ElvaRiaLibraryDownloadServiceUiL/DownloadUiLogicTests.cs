using System;
using System.ComponentModel.Design;
using ElvaRia.Library.DownloadService.Client;
using ElvaRia.Library.DownloadService.Ui.Logic;
using ElvaRia.Tests.LibraryDownloadServiceClient;
using Xunit;

namespace ElvaRia.Tests.LibraryDownloadServiceUiLogic
{
    /// <summary>
    /// The download UI logic below its WPF views: the classes that carry WPF types (the notification bar,
    /// the record rows, the command controllers) do not load under Mono.
    /// </summary>
    public class DownloadUiLogicTests
    {
        [Fact]
        public void TheBadgeShowsTheCountWithItsMessageAndASmallerFontAbove99()
        {
            var badge = new RecordItemCollectionIndicatorViewModel();
            Assert.Null(badge.DisplayNumber);

            badge.Number = 1;
            Assert.Equal(("1", "1 new video available.", 9.0), (badge.DisplayNumber, badge.Message, badge.NumberDisplayFontSize));
            badge.Number = 11;
            Assert.Equal(("11", "11 new videos available.", 9.0), (badge.DisplayNumber, badge.Message, badge.NumberDisplayFontSize));
            badge.Number = 111;
            Assert.Equal(("111", "111 new videos available.", 8.0), (badge.DisplayNumber, badge.Message, badge.NumberDisplayFontSize));
            badge.Number = 99;
            Assert.Equal(("99", "99 new videos available.", 9.0), (badge.DisplayNumber, badge.Message, badge.NumberDisplayFontSize));
            badge.Number = 0;
            Assert.Equal(("0", "No new video available.", 9.0), (badge.DisplayNumber, badge.Message, badge.NumberDisplayFontSize));
            badge.Number = -3;
            Assert.Equal(("0", "No new video available.", -3), (badge.DisplayNumber, badge.Message, badge.Number));
        }

        [Theory]
        [InlineData(-2, true, false)]
        [InlineData(-3, true, false)]
        [InlineData(0x0050, true, false)]
        [InlineData(0x0011, true, true)]
        [InlineData(6, false, true)]
        [InlineData(0x0100, false, false)]
        [InlineData(-1, false, false)]
        [InlineData(-4, false, false)]
        public void ErrorCodesAreCommunicationFirstThenIOElseGeneric(int code, bool communication, bool io)
        {
            Assert.Equal(communication, UiServiceProvider.isCommunicationsError(code));
            Assert.Equal(io, UiServiceProvider.isIOError(code));
        }

        [Fact]
        public void TheIndicatorOfACollectionTypeFollowsItsItemCount()
        {
            var controller = new RecordItemCollectionIndicatorViewModelController(null);
            var collection = new RecordItemCollection { ItemType = RecordItemCollectionTypes.GroupedNewRecordCollection };
            collection.Items.Add(new RecordItem());

            RecordItemCollectionIndicatorViewModel badge = controller.GetViewModel(collection, RecordItemCollectionTypes.GroupedNewRecordCollection);
            Assert.Same(badge, controller.GetViewModel(new RecordItemCollection(), RecordItemCollectionTypes.GroupedNewRecordCollection));
            Assert.Same(collection, badge.RecordItemCollection);
            Assert.Equal("1", badge.DisplayNumber);
            collection.Items.Add(new RecordItem());
            Assert.Equal(2, badge.Number);
            collection.Items.Clear();
            Assert.Equal("No new video available.", badge.Message);
        }
    }

    [Collection("ElvaRiaLibraryRegistry")]
    public class DownloadUiServiceTests
    {
        [Fact]
        public void TheStatusLineCountsTheRecordsTheServiceOffers()
        {
            using (var service = new DownloadService(DownloadService.Record(1, "A1", "Lines"), DownloadService.Record(2, "15", "Talk")))
            using (ServiceContainer services = ClientServiceProvider.CreateServices(null))
            {
                var controller = new RecordItemCollectionStatusViewModelController(services);
                ProgressMessageViewModel status = controller.GetViewModel();
                Assert.Same(status, controller.GetViewModel());
                Assert.Equal("0 videos available for download", status.Message);

                RecordItemCollectionModelController.SetServiceHealthStatus(0);
                Assert.True(DownloadService.WaitFor(() => status.Message == "2 videos available for download"));
                service.StandIn.Data.Records.RemoveAt(0);
                Assert.True(DownloadService.WaitFor(() => status.Message == "1 video available for download"));
            }
        }
    }
}
