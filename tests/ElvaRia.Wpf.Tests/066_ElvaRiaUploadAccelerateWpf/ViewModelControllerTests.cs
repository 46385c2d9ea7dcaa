using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Reflection;
using System.Threading;
using ElvaRia.Tests.UploadAccelerate;
using ElvaRia.Tests.UploadAccelerateUiLogic;
using ElvaRia.Upload.Accelerate;
using ElvaRia.Upload.Accelerate.Clients.Controllers;
using ElvaRia.Upload.Accelerate.UiLogic;
using ElvaRia.Upload.Accelerate.Wpf.Models;
using ElvaRia.Upload.Accelerate.Wpf.ViewModelControllers;
using ElvaRia.Upload.Accelerate.Wpf.ViewModels;
using ElvaRia.Upload.Accelerate.DataContracts;
using Xunit;

namespace ElvaRia.Tests.UploadAccelerateWpf
{
    /// <summary>
    /// The view-model controllers on the services of the client container (progress models, 025's
    /// calculator, 028's sync loop, 054's simple settings); no WPF type is touched.
    /// </summary>
    public class ViewModelControllerTests : IDisposable
    {
        private readonly ServiceContainer services = new ServiceContainer();
        private readonly FileSearchProgress search = new FileSearchProgress();
        private readonly Catalogue catalogue = new Catalogue();

        public ViewModelControllerTests()
        {
            services.AddService(typeof(FileSearchProgress), search);
            services.AddService(typeof(FileConversionProgress), new FileConversionProgress());
            services.AddService(typeof(FileUploadProgress), new FileUploadProgress());
            services.AddService(typeof(ILibraryInfoManager), catalogue);
            services.AddService(typeof(ILogWriter), new Log());
        }

        public void Dispose() { services.Dispose(); }

        private static RepositoryFileInfo File(int chapterId) { return new RepositoryFileInfo { FilePath = "/library/Files/" + chapterId + ".mp4" }; }

        [Fact]
        public void Sync_progress_shows_the_records_processed()
        {
            for (int record = 1; record <= 8; record++) catalogue.Add(record, record * 10);
            services.AddService(typeof(IProgressCalculator), ProgressCalculatorFactory.CreateProgresCalculatorBySearchProgress(services));
            var model = (LibraryRecordProgressViewModel)new LibraryRecordProgressViewModelController(services).GetViewModel();

            search.LastResult = File(40); // record 4 of 8: three done
            Assert.Equal(new object[] { 37, "3/8 videos processed" }, new object[] { model.Percentage, model.Message });

            search.SearchState = FileSearchStates.Unstarted;
            Assert.Equal(new object[] { 0, "" }, new object[] { model.Percentage, model.Message });

            catalogue.Chapters.Clear();
            search.SearchState = FileSearchStates.Completed;
            Assert.Equal(new object[] { 0, "sync completed" }, new object[] { model.Percentage, model.Message });
        }

        /// <summary>Moves the start of a chapter's time span back, as if it had taken that long so far.</summary>
        private static void Began(TimeInfoViewModelController controller, int chapterId, TimeSpan ago)
        {
            var spans = (Dictionary<int, TimeSpanInfo>)typeof(TimeInfoViewModelController).GetField("chapterTimeSpentList", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(controller);
            spans[chapterId].StartTime = DateTime.UtcNow - ago;
        }

        [Fact]
        public void Time_left_is_the_time_per_size_of_finished_chapters_over_10_s_times_the_size_left()
        {
            catalogue.Add(1, 11, 12, 13).Add(2, 21);
            foreach (var chapter in catalogue.Chapters.Values) chapter.Size = chapter.Id == 11 ? 1000 : 500;
            var controller = new TimeInfoViewModelController(services);
            var model = (TimeInfoViewModel)controller.GetViewModel();

            search.SearchState = FileSearchStates.Started;
            Assert.Equal("estimating time for sync...", model.TimeRemainedText);
            search.LastResult = File(11);
            Began(controller, 11, TimeSpan.FromSeconds(9));  // 10 s or less: left out
            search.LastResult = File(12);
            Began(controller, 12, TimeSpan.FromSeconds(60));
            search.LastResult = File(13);
            Began(controller, 13, TimeSpan.FromSeconds(40));
            search.LastResult = File(21);                    // 100 s over size 1000; 500 left

            Assert.InRange(model.TimeRemained.TotalSeconds, 49.9, 50.1);
            Assert.Equal("estimated time: less than 1 minute", model.TimeRemainedText);

            search.SearchState = FileSearchStates.Completed;
            Assert.Equal(new object[] { TimeSpan.Zero, "" }, new object[] { model.TimeRemained, model.TimeRemainedText });
        }

        [Fact]
        public void Status_texts_follow_the_search_conversion_and_upload()
        {
            var searchController = new LibraryFileSearchViewModelController(Add(new FileSyncProcessController(services)));
            var convertUploadController = new LibraryFileConvertUploadViewModelController(services);
            search.Activity = "before the view";
            var searchModel = (LibraryFileSearchViewModel)searchController.GetViewModel();
            var model = (LibraryFileConvertUploadViewModel)convertUploadController.GetViewModel();
            var conversion = (FileConversionProgress)services.GetService(typeof(FileConversionProgress));
            var upload = (FileUploadProgress)services.GetService(typeof(FileUploadProgress));

            Assert.Null(searchModel.Message); // events before GetViewModel are dropped
            search.Activity = "Checking Cells online status...";
            Assert.Equal("Checking Cells online status...", searchModel.Message);

            conversion.ConversionState = FileConversionStates.Converting;
            conversion.Percentage = 0.456;
            Assert.Equal(new object[] { "Converting...", 45 }, new object[] { model.Message, model.Progress });
            conversion.Exception = new Exception("no encoder");
            Assert.Equal("Converting(error: no encoder)...", model.Message);
            upload.UploadState = FileUploadStates.Preparing;
            Assert.Equal(new object[] { "Preparing...", 0 }, new object[] { model.Message, model.Progress });
            upload.UploadState = FileUploadStates.Aborted;
            upload.Exception = new Exception("refused");
            Assert.Equal("Upload aborted. Error: refused.", model.Message);
        }

        private FileSyncProcessController Add(FileSyncProcessController controller)
        {
            services.AddService(typeof(FileSyncProcessController), controller);
            return controller;
        }

        [Fact]
        public void An_unreachable_acceleration_service_is_named_when_the_sync_aborts()
        {
            services.AddService(typeof(IFileSearcher), FileSearcherFactory.CreateRemoteSyncFileSearcher(services, new Uri("net.tcp://127.0.0.1:28066/")));
            var sync = Add(new FileSyncProcessController(services));
            var model = (LibraryFileSearchViewModel)new LibraryFileSearchViewModelController(services).GetViewModel();

            sync.Start(true);

            Assert.StartsWith("Unable to connect to acceleration service in library server", model.Message);
        }

        [Fact]
        public void The_sync_command_starts_and_stops_the_sync_loop()
        {
            var host = new HostFiles();
            var release = new ManualResetEvent(false);
            host.Files.Add(File(11));
            host.BeforeEach = file => release.WaitOne(10000);
            services.AddService(typeof(IFileSearcher), host);
            var sync = Add(new FileSyncProcessController(services));
            var controller = new LibrarySyncCommandViewModelController(services);
            var model = (LibrarySyncCommandViewModel)controller.GetViewModel();
            Assert.Equal(new object[] { "Sync", true }, new object[] { model.Text, model.CanExecuteCommand });

            controller.ExecuteCommand();
            for (int i = 0; i < 100 && model.Text != "Stop"; i++) Thread.Sleep(50);
            Assert.Equal(new object[] { "Stop", true }, new object[] { model.Text, model.CanExecuteCommand });

            controller.ExecuteCommand();
            controller.ExecuteCommand(); // while stopping, a click does nothing
            Assert.Equal(new object[] { "Stopping...", false }, new object[] { model.Text, model.CanExecuteCommand });

            release.Set();
            sync.WaitForFinish(10000);
            for (int i = 0; i < 100 && model.Text != "Sync"; i++) Thread.Sleep(50);
            Assert.Equal(new object[] { "Sync", true }, new object[] { model.Text, model.CanExecuteCommand });
            Assert.False(sync.Running);
        }

        [Fact]
        public void Simple_settings_and_their_view_stay_in_step()
        {
            var setting = new SimpleSetting();
            services.AddService(typeof(SimpleSetting), setting);
            var manager = SimpleSettingManagerFactory.CreateLocalSimpleSettingManager(services);
            var model = (SimpleSettingViewModel)new SimpleSettingViewModelController(services).GetViewModel();

            setting.IsSimpleSettingsEnabled = true;
            setting.IsVideoUploadEnabled = null;
            Assert.Equal(new[] { true, false }, new[] { model.IsSimpleSettingsPanelVisible, model.IsVideoUploadOptionEnabled });

            model.IsVideoUploadOptionEnabled = true;
            model.IsSimpleSettingsPanelVisible = false;
            Assert.Equal(new bool?[] { false, true }, new[] { setting.IsSimpleSettingsEnabled, setting.IsVideoUploadEnabled });
            Assert.Equal(new[] { false, true }, new[] { manager.IsSimpleSettingEnabled(), manager.IsVideoUploadEnabled() });
        }

        [Fact]
        public void The_splash_text_and_the_codec_flag_reach_their_views()
        {
            var splash = new SplashContent();
            var codec = new CodecInfo();
            services.AddService(typeof(SplashContent), splash);
            services.AddService(typeof(CodecInfo), codec);
            var splashModel = (SimpleSplashViewModel)new SimpleSplashViewModelController(services).GetViewModel();
            var codecModel = (CodecInfoViewModel)new CodecInfoViewModelController(services).GetViewModel();

            splash.Message = "Validating proxy settings...";
            codec.HardwareAccelerationInUse = true;

            Assert.Equal("Validating proxy settings...", splashModel.Message);
            Assert.Equal(new object[] { true, "hardware acceleration in use" }, new object[] { codecModel.HardwareAccelerationInUse, codecModel.HardwareAccelerationInUseText });
        }
    }
}
