using System;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.Files;
using ElvaRia.Upload.Components.Conversion;
using ElvaRia.Upload.Components.Net;
using ElvaRia.Upload.Components.Net.Upload;
using ElvaRiaPackageUtil;
using Xunit;

namespace ElvaRia.Tests.UploadComponents
{
    /// <summary>
    /// The chunked cloud upload (AzureDataUploader) against the wsAdmin stand-in and its blob storage.
    /// </summary>
    [Collection(WsAdminCollection.Name)]
    public class UploadTests : IDisposable
    {
        private readonly WsAdminFixture fx;
        private readonly TempDir dir = new TempDir();
        private readonly ServiceContainer services = new ServiceContainer();
        private readonly byte[] content = Enumerable.Range(0, 10000).Select(i => (byte)(i * 7)).ToArray();

        public UploadTests(WsAdminFixture fx)
        {
            this.fx = fx;
            fx.StandIn.Data.MinChunkSize = 1024;
            fx.StandIn.Data.MaxChunkSize = 4096;
            // The storage user lives in memory only; nothing is written where CvHomeUser reads its account.
            var user = new CvHomeUser { UserName = WsAdminFixture.User, Password = WsAdminFixture.Password };
            services.AddService(typeof(CvHomeUser), user);
            services.AddService(typeof(CvHomeAdmin), new CvHomeAdmin());
            File.WriteAllBytes(dir.File("clip.mp4"), content);
        }

        public void Dispose()
        {
            services.Dispose();
            dir.Dispose();
        }

        private string Upload(string checksum)
        {
            string failure = null;
            bool finished = false;
            using (var uploader = new AzureDataUploader(services))
            {
                uploader.ProcedureFinished += (s, e) => finished = true;
                uploader.ProcedureAborted += (s, e) => failure = ((CvEventArgs)e).Exception.Message;
                uploader.Run(checksum, dir.File("clip.mp4"), DataLocations.MP4_720);
            }
            Assert.Null(failure);
            Assert.True(finished);
            return "720/CV_" + checksum + ".mp4";
        }

        [Fact]
        public void Run_puts_the_file_in_chunks_and_commits_them_in_order()
        {
            int before = fx.StandIn.Calls.Count;
            string blob = Upload("up1");

            Assert.Equal(content, fx.StandIn.Blobs[blob]);
            // 10000 bytes at the service's 4096-byte maximum: three parts, then the commit.
            Assert.Equal(new[] { "InitiateUpload", "GetPartUploadInfo", "GetPartUploadInfo", "GetPartUploadInfo", "CompleteUpload" },
                fx.StandIn.Calls.Skip(before));
        }

        [Fact]
        public void A_chunk_answered_without_ETag_is_put_again()
        {
            fx.StandIn.Data.PutsWithoutETag = 1;
            int before = fx.StandIn.Calls.Count;
            string blob = Upload("up2");

            Assert.Equal(content, fx.StandIn.Blobs[blob]);
            Assert.Equal(4, fx.StandIn.Calls.Skip(before).Count(c => c == "GetPartUploadInfo"));
        }

        [Fact]
        public void RecordResourceUploader_sends_a_resource_once()
        {
            var checksum = Guid.NewGuid();
            File.WriteAllText(dir.File("notes.pdf"), "resource text");
            var package = new ClkPackage { Title = "Record" };
            package.Resources.Add(new ClkPackage.Resource { Checksum = checksum.ToString(), Path = dir.File("notes.pdf"), Title = "Notes" });
            services.AddService(typeof(ClkPackage), package);
            services.AddService(typeof(CvCalculator), new CvCalculator());
            var temp = new CvTempFileController(dir.Path, "tmp");
            services.AddService(typeof(CvTempFileController), temp);
            services.AddService(typeof(CvImageConverter), new CvImageConverter(services));
            services.AddService(typeof(FileSyncController), new FileSyncController(services));
            services.AddService(typeof(FileSyncManager), new FileSyncManager(services) { BinaryDirPath = dir.Path });

            string key = "resource/" + checksum.ToString("N").ToUpper() + ".pdf";
            for (int run = 0; run < 2; run++)
            {
                int uploads = fx.StandIn.Calls.Count(c => c == "SyncLybraryServerUploadResource");
                using (var uploader = new RecordResourceUploader(services))
                {
                    Exception failure = null;
                    uploader.ProcessAborted += (s, e) => failure = e.Exception;
                    uploader.Start(true);
                    Assert.Null(failure);
                }
                Assert.Equal(Convert.ToBase64String(File.ReadAllBytes(dir.File("notes.pdf"))), fx.StandIn.Attachments[key]);
                // The second run finds the resource online and sends nothing.
                Assert.Equal(run == 0 ? uploads + 1 : uploads, fx.StandIn.Calls.Count(c => c == "SyncLybraryServerUploadResource"));
            }
        }

        [Fact]
        public void The_utility_controller_tells_whether_the_upload_succeeded()
        {
            using (var home = new RegistryValues(@"SOFTWARE\ElvaRia\ElvaRia Home", "HomeAccountName", "HomeAccountPassword"))
            using (var library = new RegistryValues(@"SOFTWARE\ElvaRia\ElvaRia Library", "DataPath"))
            using (var controller = new CvCaptureAndConvertUtilController { ExecutableDirPath = AppDomain.CurrentDomain.BaseDirectory })
            {
                home.Set("HomeAccountName", WsAdminFixture.User);
                home.Set("HomeAccountPassword", new CvCrypto().EncryptTo64BaseString(WsAdminFixture.Password));
                library.Set("DataPath", dir.Path);

                Assert.True(controller.UploadFile(dir.File("clip.mp4"), "up34"));
                Assert.Equal(content, fx.StandIn.Blobs.Single(b => b.Key.Contains("CV_up34")).Value);
                Assert.False(controller.UploadFile(dir.File("gone.mp4"), "up35"));
            }
        }
    }
}
