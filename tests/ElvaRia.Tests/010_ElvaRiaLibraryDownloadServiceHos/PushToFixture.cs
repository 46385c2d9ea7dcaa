using System;
using System.Configuration;
using System.IO;
using System.ServiceModel;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using ElvaRia.Library.DownloadService.Client.General;
using ElvaRia.Library.DownloadService.Host;
using ElvaRia.Stubs.Online;
using Microsoft.Win32;
using Newtonsoft.Json.Linq;

namespace ElvaRia.Tests.LibraryDownloadServiceHost
{
    /// <summary>
    /// A library server running 010's host as its start does: the data folder in a temp dir, named in
    /// HKLM SOFTWARE\ElvaRia\ElvaRia Library (restored on Dispose), the online stand-in serving the
    /// pushes given to it, and the general service on net.tcp://127.0.0.1:28010/.
    /// </summary>
    internal sealed class PushToServer : IDisposable
    {
        public const int Port = 28010;
        private const string KEY = @"SOFTWARE\ElvaRia\ElvaRia Library";
        private static readonly string[] Names = { "DataPath", "DatabasePath", "remoteServerIP" };
        private readonly object[] saved = new object[Names.Length];

        public string Root { get; private set; }
        public string DataPath { get; private set; }
        public OnlineData Data { get; private set; }
        public OnlineStandIn Online { get; private set; }
        public Guid Customer { get; private set; }
        public IServiceProvider Basic { get; private set; }
        public DownloadServiceLocalHostManager Host { get; private set; }

        public PushToServer()
        {
            Root = Path.Combine(Path.GetTempPath(), "pushto_" + Guid.NewGuid().ToString("N"));
            DataPath = Path.Combine(Root, "data") + Path.DirectorySeparatorChar;
            Directory.CreateDirectory(Path.Combine(Root, "files", "covers"));
            Directory.CreateDirectory(DataPath);
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(KEY))
            {
                for (int i = 0; i < Names.Length; i++) { saved[i] = key.GetValue(Names[i]); key.DeleteValue(Names[i], false); }
                key.SetValue("DataPath", DataPath);
                key.SetValue("DatabasePath", Path.Combine(Root, "CVDB.mdb"));
            }
            Customer = Guid.NewGuid();
            Data = new OnlineData { FilesDirectory = Path.Combine(Root, "files") };
        }

        /// <summary>A file the online stand-in serves at ~/files/NAME.</summary>
        public void File(string name, byte[] content)
        {
            System.IO.File.WriteAllBytes(Path.Combine(Data.FilesDirectory, name.Replace('/', Path.DirectorySeparatorChar)), content);
        }

        /// <summary>
        /// A video pushed to this library for a product (HOSTED_COLLECTION, EXCHANGE, WORKSPACE): the
        /// push notification, the master video with rating, audiences, subtitle and resource, the
        /// webplayer chapter at 720p (from chapterUrl when given) and the cover image.
        /// </summary>
        public JObject Push(string productName, string externalId, string title, string region = "AUS", int rating = 58, string audiences = "64,66",
            bool isMaster = true, string chapterUrl = null)
        {
            var trackingCode = "TC" + externalId;
            var notification = new JObject
            {
                ["Id"] = Guid.NewGuid().ToString("N").ToUpper(), ["CustomerId"] = Customer, ["ProductName"] = productName, ["ExternalId"] = externalId,
                ["TrackingCode"] = trackingCode, ["RegionCode"] = region, ["IsMaster"] = isMaster, ["DateCreated"] = "2024-03-01T10:00:00",
                ["UserEmail"] = "teacher@school.example", ["DisplayName"] = "Ann Teacher", ["Message"] = "for year 9", ["Notified"] = 0,
                ["Metadata"] = new JObject { ["SubjectId"] = 9, ["Subject"] = "Science" }
            };
            Data.Notifications.Add(notification);
            // A legacy (not master) Exchange video has no master record: the host builds it from the webplayer.
            if (isMaster)
                Data.MasterVideos.Add(JObject.Parse("{Id:" + externalId + ",Name:'" + title + "',TrackingCode:'" + trackingCode
                + "',Description:'About " + title + "',Duration:60000,Rating:{Id:" + rating + "},Audiences:{Data:[{Id:" + audiences.Replace(",", "},{Id:") + "}]},"
                + "Subtitles:[{Id:'CK" + externalId + "',FileUrl:'~/files/" + externalId + ".srt'}],"
                + "Resources:[{Id:'r" + externalId + "',Title:'Worksheet',FileUrl:'~/files/r" + externalId + ".pdf',FileName:'sheet.pdf',Ext:'.pdf',Order:1}]}"));
            Data.Videos.Add(JObject.Parse("{TrackingCode:'" + trackingCode + "',Title:'" + title + "',Chapters:[{Id:'c1',Title:'Part 1',CheckSum:'CK" + externalId
                + "',DurationInSec:60,Has720p:true,Url720p:'" + (chapterUrl ?? "~/files/" + externalId + ".mp4") + "'}]}"));
            Data.CoverImages[trackingCode] = "covers/" + trackingCode + ".jpg";
            File(externalId + ".mp4", new byte[200000]);
            File(externalId + ".srt", System.Text.Encoding.ASCII.GetBytes("1\r\n00:00:01,000 --> 00:00:02,000\r\nHello\r\n"));
            File("r" + externalId + ".pdf", new byte[] { 37, 80, 68, 70 });
            File("covers/" + trackingCode + ".jpg", new byte[] { 0xFF, 0xD8, 0xFF, 0xD9 });
            return notification;
        }

        /// <summary>Starts the host as its Program.Main does, for this customer and country.</summary>
        public void Start(string countryCode = "AUS")
        {
            if (Online == null)
                Online = LibraryApiClient.Online.Start(Data);
            HostServiceProvider.CustomerGuid = Customer;
            HostServiceProvider.CountryCode = countryCode;
            Basic = HostServiceProvider.CreateBasicServices(null);
            Host = new DownloadServiceLocalHostManager(Basic) { ServerUri = new Uri("net.tcp://127.0.0.1:" + Port + "/") };
            Host.StartHosting();
        }

        public void Stop()
        {
            if (Host != null)
                Host.Dispose();
            if (Basic != null)
                ((IDisposable)Basic).Dispose();
            Host = null;
            Basic = null;
        }

        /// <summary>
        /// One call through 052's client and binding, a channel per call as its proxy makes them.
        /// Mono's listener may miss a connection, and Mono's client then waits for the preamble answer
        /// with no timeout at all: a call not done in 15 s is aborted and made again, twice at most.
        /// </summary>
        public static T Call<T>(Func<DownloadServiceClient, T> call)
        {
            for (int attempt = 1; ; attempt++)
            {
                var timeout = TimeSpan.FromSeconds(10);
                var client = new DownloadServiceClient(new NetTcpBinding(SecurityMode.None) { MaxReceivedMessageSize = 4194304, MaxBufferSize = 4194304,
                    OpenTimeout = timeout, SendTimeout = timeout, ReceiveTimeout = timeout, CloseTimeout = timeout }, new EndpointAddress("net.tcp://127.0.0.1:" + Port + "/DownloadService/General/"));
                var task = Task.Factory.StartNew(() =>
                {
                    try { var result = call(client); client.Close(); return result; }
                    catch (Exception) { client.Abort(); throw; }
                }, TaskCreationOptions.LongRunning);
                try
                {
                    if (task.Wait(TimeSpan.FromSeconds(15)))
                        return task.Result;
                }
                catch (AggregateException e) when (!(e.InnerException is TimeoutException) || attempt == 3)
                {
                    ExceptionDispatchInfo.Capture(e.InnerException).Throw();
                }
                catch (AggregateException)
                {
                    continue;
                }
                ThreadPool.QueueUserWorkItem(_ => { try { client.Abort(); } catch (Exception) { } });
                if (attempt == 3)
                    throw new TimeoutException("The download service did not answer.");
            }
        }

        /// <summary>The clk (or metadata) file the host saved to the product's share.</summary>
        public XElement SharedXml(string productFolder, string name)
        {
            return XElement.Load(Path.Combine(DataPath, "Shared", productFolder, name + ".xml"));
        }

        /// <summary>Sets a setting of 010's Properties.Settings for this test (Dispose restores it).</summary>
        public void Setting(string name, object value)
        {
            var settings = (SettingsBase)typeof(HostServiceProvider).Assembly.GetType("ElvaRia.Library.DownloadService.Host.Properties.Settings")
                .GetProperty("Default").GetValue(null, null);
            var old = settings[name];
            settings[name] = value;
            restore += () => settings[name] = old;
        }

        private Action restore = () => { };

        public void Dispose()
        {
            Stop();
            restore();
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(KEY))
                for (int i = 0; i < Names.Length; i++)
                    if (saved[i] == null) key.DeleteValue(Names[i], false); else key.SetValue(Names[i], saved[i]);
            try { Directory.Delete(Root, true); } catch (IOException) { } catch (UnauthorizedAccessException) { }
        }

        /// <summary>Waits up to 30 s for the condition; a condition that throws (a service not open yet) is false.</summary>
        public static bool WaitFor(Func<bool> condition)
        {
            DateTime end = DateTime.UtcNow.AddSeconds(30);
            while (!Holds(condition))
            {
                if (DateTime.UtcNow > end)
                    return false;
                Thread.Sleep(100);
            }
            return true;
        }

        private static bool Holds(Func<bool> condition)
        {
            try { return condition(); }
            catch (Exception) { return false; }
        }
    }
}
