using System;
using System.ComponentModel.Design;
using System.IO;
using ElvaRia.Library.Components.Client.Controllers;
using ElvaRia.Stubs.LibraryServer;
using Xunit;

namespace ElvaRia.Tests.LibraryClient
{
    /// <summary>Tests that need the library server's fixed command port 9053 (ServerSettingManager's constant).</summary>
    [CollectionDefinition(Name, DisableParallelization = true)]
    public class LibraryServerCollection
    {
        public const string Name = "007 library server";

        /// <summary>Tests that read app.config's WCF endpoint (SystemWebLastOrderer must run it first).</summary>
        public const string WcfName = "Library server client";
    }

    internal static class LibraryServerHost
    {
        /// <summary>
        /// Categories 1 (Science) > 2 (Physics); records 3 "Atoms" (tracking code AB12, chapters 30/31 ready to
        /// delete), 17 "Waves" (chapter 170 not ready), 42 "Stars" (chapter 420 already deleted).
        /// </summary>
        public static LibraryServerData Data()
        {
            var data = new LibraryServerData { SsoUrl = "http://127.0.0.1/sso", OnlineBaseUrl = "http://127.0.0.1/play/" };
            data.Categories.Add(new LibraryServerData.Category { Id = 1, ParentId = -1, Title = "Science" });
            data.Categories.Add(new LibraryServerData.Category { Id = 2, ParentId = 1, Title = "Physics" });
            data.Records.Add(new LibraryServerData.Record { Id = 3, ParentId = 2, Title = "Atoms", TrackingCode = "AB12" });
            data.Records.Add(new LibraryServerData.Record { Id = 17, ParentId = 2, Title = "Waves" });
            data.Records.Add(new LibraryServerData.Record { Id = 42, ParentId = 1, Title = "Stars" });
            data.Chapters.Add(new LibraryServerData.Chapter { Id = 30, ParentId = 3, Title = "One", FileExtension = ".mp4", Checksum = "c30", FileStatus = 0x05 });
            data.Chapters.Add(new LibraryServerData.Chapter { Id = 31, ParentId = 3, Title = "Two", FileExtension = ".mp4", Checksum = "c31", FileStatus = 0x05 });
            data.Chapters.Add(new LibraryServerData.Chapter { Id = 170, ParentId = 17, Title = "One", FileStatus = 0x04 });
            data.Chapters.Add(new LibraryServerData.Chapter { Id = 420, ParentId = 42, Title = "One", FileStatus = 0x11 });
            return data;
        }

        /// <summary>The stand-in with commands on <paramref name="port"/> (0: any) and, unless wcf is false, its WCF service.</summary>
        public static LibraryServerStandIn Start(int port = 0, bool wcf = false)
        {
            return new LibraryServerStandIn(Data(), port, wcf ? 0 : -1);
        }

        /// <summary>A container whose ILibraryServerService is the product's WCF proxy on the stand-in.</summary>
        public static ServiceContainer Services(LibraryServerStandIn server)
        {
            var services = new ServiceContainer();
            services.AddService(typeof(ILibraryServerService), new LibraryServerServiceProxyClient(services, server.ServiceUri));
            return services;
        }

        public static void DeleteStoredList(Guid id)
        {
            File.Delete(Path.Combine(IoUtil.GetTypeStorageDirPath(typeof(StringList)), id + ".xml"));
        }
    }
}
