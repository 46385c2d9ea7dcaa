using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Reflection;
using ElvaRia.Data.Local;
using ElvaRia.Tests.UploadComponents;
using ElvaRia.Upload.Accelerate;
using ElvaRia.Upload.Accelerate.Clients.Controllers;
using ElvaRia.Upload.Accelerate.UiLogic;
using ElvaRia.Upload.Accelerate.UiLogic.Controllers;
using ElvaRia.Upload.Components;
using HttpProxy;
using Xunit;

namespace ElvaRia.Tests.UploadAccelerateUiLogic
{
    /// <summary>Keeps every message it is given.</summary>
    public class Messages : IDisplayer
    {
        public List<string> Shown { get; } = new List<string>();
        public string Message { get { return Shown.LastOrDefault(); } set { Shown.Add(value); } }
    }

    /// <summary>
    /// The client's container, built once per process from these settings: the COSA host at 127.0.0.1 on a
    /// port where nothing listens (the host stays closed behind 027's activation check), a temporary
    /// working folder, and a converter list with an unknown name and a duplicate.
    /// </summary>
    public static class Client
    {
        public static readonly string WorkingDir = Path.Combine(Path.GetTempPath(), "t028_" + Guid.NewGuid().ToString("N"));

        public static ServiceContainer Services
        {
            get
            {
                var settings = ElvaRia.Upload.Accelerate.UiLogic.Properties.Settings.Default;
                if (settings.WorkingDirectoryPath != WorkingDir)
                {
                    Directory.CreateDirectory(WorkingDir);
                    AppDomain.CurrentDomain.ProcessExit += (s, e) => { try { Directory.Delete(WorkingDir, true); } catch (IOException) { } };
                    settings["WorkingDirectoryPath"] = WorkingDir;
                    settings["IFileRepositoryServiceIp"] = "127.0.0.1";
                    settings["IFileRepositoryServicePort"] = 28028;
                    settings["IFileConverterTypes"] = "Bogus|ElecardH264GpgpuConverter|CvH264Converter|Elecard";
                }
                return LogicServiceProvider.Services;
            }
        }
    }

    [Collection("ElvaRiaLibraryRegistry")]
    public class UiLogicTests : IDisposable
    {
        private const string LibraryKey = @"SOFTWARE\ElvaRia\ElvaRia Library";
        private readonly RegistryValues library = new RegistryValues(LibraryKey, "DatabasePath", "DataPath", "LibraryServerAppPath", "useProxyServer", "proxyAddress", "proxyPort", "ProxyUser", "ProxyPass");
        private readonly TempDir dir = new TempDir();

        public UiLogicTests()
        {
            using (var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(LibraryKey))
                foreach (var name in new[] { "DatabasePath", "LibraryServerAppPath", "ProxyUser", "ProxyPass" })
                    key.DeleteValue(name, false);
            library.Set("DataPath", Client.WorkingDir); // the library data, where the client keeps its video file info
        }

        public void Dispose()
        {
            library.Dispose();
            dir.Dispose();
        }

        private static object Invoke(Type type, object target, string method, params object[] args)
        {
            try
            {
                return type.GetMethod(method, BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Instance).Invoke(target, args);
            }
            catch (TargetInvocationException ex)
            {
                throw ex.InnerException;
            }
        }

        private static string[] ConverterNames(object converter)
        {
            var list = converter.GetType().GetProperty("Converters");
            return list == null ? new[] { converter.GetType().Name } : ((IEnumerable)list.GetValue(converter)).Cast<object>().Select(c => c.GetType().Name).ToArray();
        }

        private void UseLibraryProxy(HttpProxyServer proxy, string user = null, string password = null)
        {
            library.Set("useProxyServer", 1);
            library.Set("proxyAddress", "127.0.0.1");
            library.Set("proxyPort", proxy.Port.ToString());
            if (user != null)
            {
                library.Set("ProxyUser", ZalroNex.Encryption.SimpleEncrypt(user));
                library.Set("ProxyPass", ZalroNex.Encryption.SimpleEncrypt(password));
            }
        }

        [Fact]
        public void The_client_container_holds_the_remote_managers_of_the_configured_host()
        {
            var services = Client.Services;

            Assert.Equal(new Uri("net.tcp://127.0.0.1:28028/"), LogicServiceProvider.HostUri);
            Assert.IsType<RemoteLibraryInfoManager>(services.GetService(typeof(ILibraryInfoManager)));
            Assert.IsType<RemoteSyncFileSearcher>(services.GetService(typeof(IFileSearcher)));
            Assert.IsType<RemoteCacheDataManager>(services.GetService(typeof(ICacheDataManager)));
            Assert.IsType<RemoteSyncReportManager>(services.GetService(typeof(ISyncReportManager)));
            Assert.IsType<RemoteSyncLibraryDataChangeMonitor>(services.GetService(typeof(IDataChangeMonitor)));
            Assert.IsType<FileSyncProcessController>(services.GetService(typeof(FileSyncProcessController)));
            // Unknown names are skipped, a converter named twice is used once, in the configured order.
            Assert.Equal(new[] { "H264ElecardFileConverter", "H264FileConverter" }, ConverterNames(services.GetService(typeof(IFileConverter))));
        }

        [Fact]
        public void Without_configured_converters_the_library_server_gets_both_H264_converters_and_others_one()
        {
            var services = Client.Services;
            var settings = ElvaRia.Upload.Accelerate.UiLogic.Properties.Settings.Default;
            var provider = typeof(LogicServiceProvider);
            Func<string[]> choose = () =>
            {
                Invoke(provider, null, "InitializeParameters", services);
                return ConverterNames(Invoke(provider, null, "CreateIFileConverter", services, dir.Path));
            };
            try
            {
                settings["IFileConverterTypes"] = "";
                Assert.Equal(new[] { "H264FileConverter" }, choose());
                File.WriteAllText(dir.File("CVDB.mdb"), "");
                library.Set("DatabasePath", dir.File("CVDB.mdb")); // the library database is on this machine
                Assert.Equal(new[] { "H264FileConverter", "H264ElecardFileConverter" }, choose());
                settings["IFileConverterTypes"] = "ElecardH264GpgpuConverter";
                Assert.Equal(new[] { "H264ElecardFileConverter" }, choose());
            }
            finally
            {
                settings["IFileConverterTypes"] = "Bogus|ElecardH264GpgpuConverter|CvH264Converter|Elecard";
                library.Set("DatabasePath", "");
                Invoke(provider, null, "InitializeParameters", services);
            }
        }

        [Fact]
        public void Windows_6_1_is_the_oldest_system_accepted()
        {
            var messages = new Messages();
            using (var inspector = InspectorFactory.CreateOperatingSystemInspector(Client.Services, messages))
            {
                inspector.Inspect(); // this machine passes
                var type = inspector.GetType();
                Invoke(type, inspector, "ValidateOsInServer", new OperatingSystem(PlatformID.Win32NT, new Version(6, 1)));
                Assert.Throws<NotSupportedException>(() => Invoke(type, inspector, "ValidateOsInServer", new OperatingSystem(PlatformID.Win32NT, new Version(6, 0))));
                Assert.Throws<NotSupportedException>(() => Invoke(type, inspector, "ValidateOsInServer", new OperatingSystem(PlatformID.Win32NT, new Version(5, 2))));
            }
        }

        [Fact]
        public void Without_a_host_address_the_host_check_asks_for_the_library_server()
        {
            using (var inspector = InspectorFactory.CreateHostCommunicationInspector(Client.Services, new Messages(), null))
            {
                var refusal = Assert.Throws<Exception>(() => inspector.Inspect());
                Assert.StartsWith("No COSA host information is provided.", refusal.Message);
            }
        }

        [Fact]
        public void The_start_up_checks_pass_system_conversion_and_proxy_and_end_at_the_closed_host()
        {
            var messages = new Messages();
            Assert.NotNull(Client.Services);
            using (var site = new LocalSite().Start())
            using (var proxy = new HttpProxyServer().Start())
            {
                proxy.HostMap["www.elvaria.example"] = site.Endpoint;
                UseLibraryProxy(proxy);

                var refusal = Assert.ThrowsAny<Exception>(() => UiServiceInitializer.InitializeUiServices(messages));

                Assert.Contains("COSA could not find the COSA host", refusal.Message);
                Assert.Contains("Port 28028", refusal.Message);
                Assert.Contains(proxy.Requests, r => r.StartsWith("GET http://www.elvaria.example/"));
            }
            var shown = messages.Shown;
            int os = shown.IndexOf("Checking operating system support..."), avi = shown.IndexOf("Validating AVI to MP4 encoding..."),
                wmv = shown.IndexOf("Validating WMV to MP4 encoding..."), proxied = shown.IndexOf("Proxy setting validated."),
                host = shown.IndexOf("Connecting to COSA host at net.tcp://127.0.0.1:28028/...");
            Assert.True(os >= 0 && os < avi && avi < wmv && wmv < proxied && proxied < host, string.Join(" | ", shown));
            Assert.DoesNotContain("Starting library data change monitor...", shown);
        }

        [Fact]
        public void A_failing_check_stops_the_later_ones()
        {
            var messages = new Messages();
            Assert.NotNull(Client.Services);
            using (var proxy = new HttpProxyServer { RequiredUser = "jo", RequiredPassword = "pw" }.Start())
            {
                UseLibraryProxy(proxy, "jo", "wrong");

                var refusal = Assert.ThrowsAny<Exception>(() => UiServiceInitializer.InitializeUiServices(messages));

                Assert.Contains("proxy server credentials", refusal.Message);
            }
            Assert.Contains("Validating proxy settings...", messages.Shown);
            Assert.DoesNotContain(messages.Shown, m => m != null && m.StartsWith("Connecting to COSA host"));
        }
    }
}
