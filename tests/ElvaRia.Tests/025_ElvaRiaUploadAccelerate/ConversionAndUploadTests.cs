using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using ElvaRia.Tests.UploadComponents;
using ElvaRia.Upload.Accelerate;
using ElvaRia.Upload.Accelerate.Controllers;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Net;
using ElvaRiaPackageUtil;
using Xunit;

namespace ElvaRia.Tests.UploadAccelerate
{
    /// <summary>
    /// The converters run 068's CaptureAndConvertUtility.exe (beside the test assembly), which converts with ffmpeg.
    /// </summary>
    public class ConversionTests : IClassFixture<SampleVideo>, IDisposable
    {
        private readonly SampleVideo video;
        private readonly TempDir dir = new TempDir();
        private readonly ServiceContainer services = new ServiceContainer();
        private readonly Reports reports = new Reports();
        private readonly CvTempFileController temp;

        public ConversionTests(SampleVideo video)
        {
            this.video = video;
            temp = new CvTempFileController(dir.Path, "tmp");
            services.AddService(typeof(CvTempFileController), temp);
            services.AddService(typeof(ISyncReportManager), reports);
            services.AddService(typeof(ILogWriter), new Log());
        }

        public void Dispose()
        {
            services.Dispose();
            dir.Dispose();
        }

        /// <summary>Chapter 7 of the library, read through its stream.</summary>
        private FileConversionPara Chapter7(string destination = null)
        {
            var file = new RepositoryFileInfo { FilePath = "/library/Files/7.mp4", Checksum = Guid.NewGuid(), Location = DataLocations.MP4_240, StreamCreator = () => File.OpenRead(video.Path) };
            return new FileConversionPara { FileInfo = file, ProgressInfo = new FileConversionProgress(), DestinationFilePath = destination };
        }

        private static string BinDir { get { return Path.GetDirectoryName(typeof(CvHomeUser).Assembly.Location); } }

        [Fact]
        public void A_chapter_is_converted_to_H264_MP4()
        {
            IFileConverter converter = FileConverterFactory.CreateH264Converter(services, dir.Path);
            var para = Chapter7();
            converter.ConvertFile(para);

            Assert.Equal(FileConversionStates.Completed, para.ProgressInfo.ConversionState);
            Assert.EndsWith(para.FileInfo.Checksum.ToString("N").ToUpper() + "_MP4_240.mp4", para.DestinationFilePath);
            Assert.True(VideoUtility.IsH264MP4Video(para.DestinationFilePath));
            var report = Assert.Single(reports.Saved);
            Assert.Equal(SyncReportTypes.MediaFileConversionSucceeded, report.ReportType);
            Assert.Equal(7, report.ChapterId);
            Assert.Equal(FileResolutions.MP4_240, report.Resolution);
            Assert.Empty(Directory.GetFiles(temp.TempPath)); // the copied source is deleted
        }

        [Fact]
        public void A_chapter_is_converted_to_VC1_with_the_DVD_PAL_profile()
        {
            IFileConverter converter = FileConverterFactory.CreateDvcVc1Converter(services, BinDir);
            var para = Chapter7(dir.File("out/7.wmv"));
            converter.ConvertFile(para);

            Assert.Equal(FileConversionStates.Completed, para.ProgressInfo.ConversionState);
            using (var wmv = File.OpenRead(dir.File("out/7.wmv")))
                Assert.Equal(0x30, wmv.ReadByte());
        }

        [Fact]
        public void A_failed_conversion_is_aborted_and_reported()
        {
            // No conversion program in this folder.
            IFileConverter converter = FileConverterFactory.CreateDvcVc1Converter(services, dir.Path);
            var para = Chapter7(dir.File("7.wmv"));
            converter.ConvertFile(para);

            Assert.Equal(FileConversionStates.Aborted, para.ProgressInfo.ConversionState);
            var report = Assert.Single(reports.Saved);
            Assert.Equal(SyncReportTypes.MediaFileConversionFailed, report.ReportType);
            Assert.Equal("Conversion failed. Cannot find the program for conversion.", report.Message);
            Assert.Empty(Directory.GetFiles(temp.TempPath));
        }

        [Fact]
        public void The_factories_refuse_a_missing_folder_and_the_composite_needs_a_converter()
        {
            string missing = dir.File("missing");
            Assert.Throws<DirectoryNotFoundException>(() => FileConverterFactory.CreateH264Converter(services, missing));
            Assert.Throws<DirectoryNotFoundException>(() => FileConverterFactory.CreateH264ElecardConverter(services, missing));
            Assert.Throws<FileNotFoundException>(() => FileConverterFactory.CreateDvcVc1Converter(services, missing));

            IFileConverter none = FileConverterFactory.CreateCompositConverter(services, dir.Path, new List<ConverterTypes>());
            Assert.Throws<ArgumentException>(() => none.ConvertFile(Chapter7()));
        }
    }

    /// <summary>
    /// Uploads run `CaptureAndConvertUtility.exe -cmd upload` against the wsAdmin stand-in and its blob storage.
    /// </summary>
    [Collection(WsAdminCollection.Name)]
    public class UploadTests : IDisposable
    {
        private readonly WsAdminFixture fx;
        private readonly TempDir dir = new TempDir();
        private readonly ServiceContainer services = new ServiceContainer();
        private readonly Reports reports = new Reports();

        public UploadTests(WsAdminFixture fx)
        {
            this.fx = fx;
            services.AddService(typeof(CvCalculator), new CvCalculator());
            services.AddService(typeof(CvHomeUser), new CvHomeUser { UserName = WsAdminFixture.User, Password = WsAdminFixture.Password });
            services.AddService(typeof(CvHomeAdmin), new CvHomeAdmin());
            services.AddService(typeof(FileSyncManager), new FileSyncManager(services) { BinaryDirPath = dir.Path });
            services.AddService(typeof(CvTempFileController), new CvTempFileController(dir.Path, "tmp"));
            services.AddService(typeof(ISyncReportManager), reports);
            services.AddService(typeof(ILogWriter), new Log());
            File.WriteAllBytes(dir.File("7.mp4"), Enumerable.Range(0, 5000).Select(i => (byte)i).ToArray());
        }

        public void Dispose()
        {
            services.Dispose();
            dir.Dispose();
        }

        private FileUploadPara Chapter7(Guid checksum)
        {
            var file = new RepositoryFileInfo { FilePath = dir.File("7.mp4"), Checksum = checksum, Location = DataLocations.MP4_480, StreamCreator = () => File.OpenRead(dir.File("7.mp4")) };
            return new FileUploadPara { FileInfo = file, ProgressInfo = new FileUploadProgress() };
        }

        [Fact]
        public void A_chapter_is_uploaded_and_reported()
        {
            var para = Chapter7(Guid.NewGuid());
            FileUploaderFactory.CreateVideoFileUploaderToAzure(services).UploadFile(para);

            Assert.Equal(FileUploadStates.Completed, para.ProgressInfo.UploadState);
            Assert.Contains(File.ReadAllBytes(dir.File("7.mp4")), fx.StandIn.Blobs.Values);
            var report = Assert.Single(reports.Saved);
            Assert.Equal(SyncReportTypes.video_detection__upload__completed, report.ReportType);
            Assert.Equal(FileResolutions.MP4_480, report.Resolution);
        }

        [Fact]
        public void A_chapter_already_online_is_not_uploaded_again()
        {
            var checksum = Guid.NewGuid();
            fx.StandIn.Blobs["480/" + checksum.ToString("N").ToUpper()] = new byte[] { 1 };
            int blobs = fx.StandIn.Blobs.Count;
            var para = Chapter7(checksum);
            FileUploaderFactory.CreateVideoFileUploaderToAzure(services).UploadFile(para);

            Assert.Equal(FileUploadStates.Completed, para.ProgressInfo.UploadState);
            Assert.Equal(blobs, fx.StandIn.Blobs.Count);
            Assert.Empty(reports.Saved);
        }
    }
}
