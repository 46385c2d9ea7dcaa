using System;
using System.Collections.Generic;
using System.Configuration;
using System.Threading;
using ElvaRia.Library.DownloadService;
using ElvaRia.Library.DownloadService.Client;
using ElvaRia.Stubs.LibraryDownloadService;
using Microsoft.Win32;

namespace ElvaRia.Tests.LibraryDownloadServiceClient
{
    /// <summary>
    /// Starts the download-service stand-in on a free 127.0.0.1 port and points 052's client at it the
    /// way a library-server client finds it: HKLM SOFTWARE\ElvaRia\ElvaRia Library "remoteServerIP" and the
    /// DownloadServerPort setting. Dispose stops it and puts the registry values back.
    /// </summary>
    public sealed class DownloadService : IDisposable
    {
        private const string KEY = @"SOFTWARE\ElvaRia\ElvaRia Library";
        private static readonly string[] Names = { "remoteServerIP", "DatabasePath", "LibraryServerAppPath" };
        private readonly object[] saved = new object[Names.Length];

        public DownloadServiceStandIn StandIn { get; private set; }

        public DownloadService(params RecordContent[] records)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(KEY))
            {
                for (int i = 0; i < Names.Length; i++) { saved[i] = key.GetValue(Names[i]); key.DeleteValue(Names[i], false); }
                key.SetValue("remoteServerIP", "127.0.0.1");
            }
            int port = DownloadServiceStandIn.FreePort();
            var settings = (SettingsBase)typeof(ClientServiceProvider).Assembly
                .GetType("ElvaRia.Library.DownloadService.Client.Properties.Settings").GetProperty("Default").GetValue(null, null);
            settings["DownloadServerPort"] = port;
            StandIn = new DownloadServiceStandIn(new DownloadServiceData { Records = new List<RecordContent>(records) }, port);
        }

        public void Dispose()
        {
            RecordItemCollectionModelController.SetServiceHealthStatus(-4);
            StandIn.Dispose();
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(KEY))
                for (int i = 0; i < Names.Length; i++)
                    if (saved[i] == null) key.DeleteValue(Names[i], false); else key.SetValue(Names[i], saved[i]);
        }

        public static RecordContent Record(int productType, string remoteId, string title, string series = null)
        {
            var requester = new Person { Id = "u1", Email = "teacher@school.example" };
            return new RecordContent
            {
                ProductType = productType, RemoteId = remoteId, ItemCode = "IC" + remoteId, Title = title, SeriesName = series,
                Requester = requester, Message = "please", RequestTime = DateTime.Now,
                Transactions = new List<TransactionDetails> { new TransactionDetails { TransactionId = "t" + remoteId, TransactionRequester = requester } },
            };
        }

        /// <summary>
        /// Waits up to 90 s for the condition: the pollers' pool threads come late on a loaded machine, and a
        /// connection that Mono's net.tcp listener misses holds a call up to WCF's one-minute timeout.
        /// </summary>
        public static bool WaitFor(Func<bool> condition)
        {
            DateTime end = DateTime.UtcNow.AddSeconds(90);
            while (!condition())
            {
                if (DateTime.UtcNow > end)
                    return false;
                Thread.Sleep(50);
            }
            return true;
        }
    }
}
