using System;
using System.IO;
using System.Linq;
using ElvaRia.Upload.Accelerate.Services;
using ElvaRia.Upload.Components.Controller.Database;
using Xunit;

namespace ElvaRia.Tests.UploadAccelerateServices
{
    [Collection("ElvaRiaLibraryRegistry")]
    public class ServerServiceProviderTests
    {
        [Fact]
        public void The_server_refuses_to_start_without_an_online_account_after_using_up_the_clean_flag()
        {
            using (var server = new UnactivatedServer())
            {
                server.SetCleanFlag(1);
                var refusal = Assert.Throws<IOException>(() => ServerServiceProvider.IntializeServices(null));
                Assert.Contains("No ElvaRia Online account info", refusal.Message);
                Assert.Contains("run the activation wizard", refusal.Message);
                Assert.Equal(0, server.CleanFlag); // the one-shot flag is reset before the check
                Assert.Null(ServerServiceProvider.Services.GetService(typeof(ElvaRia.Upload.Accelerate.IFileSearcher)));
            }
        }

        [Fact]
        public void The_additional_sync_locations_are_read_from_the_setting()
        {
            var settings = ElvaRia.Upload.Accelerate.Services.Properties.Settings.Default;
            using (new UnactivatedServer())
            {
                settings["AdditionalSyncLocations"] = "MP4_720|Nowhere|mp4_480|MP4_1080";
                try
                {
                    int before = ServerServiceProvider.AdditionalSyncLocations.Count;
                    Assert.ThrowsAny<Exception>(() => ServerServiceProvider.IntializeServices(null));
                    // Names are matched exactly; unknown ones are skipped.
                    Assert.Equal(new[] { DataLocations.MP4_720, DataLocations.MP4_1080 }, ServerServiceProvider.AdditionalSyncLocations.Skip(before).ToArray());
                }
                finally
                {
                    settings["AdditionalSyncLocations"] = "";
                }
            }
        }
    }
}
