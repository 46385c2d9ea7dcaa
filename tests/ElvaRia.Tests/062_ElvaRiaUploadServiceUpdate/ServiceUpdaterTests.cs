using System;
using System.ComponentModel.Design;
using System.IO;
using ElvaRia.Upload.Service.Update;
using ElvaRia.Upload.Service.Update.Controller;
using ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload;
using ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.Credential;
using ElvaRiaPackageUtil;
using Microsoft.Win32;
using Xunit;

namespace ElvaRia.Tests.UploadServiceUpdate
{
    /// <summary>
    /// The Home-to-Upload update steps on a temporary library folder. The library DataPath and the
    /// services' ImagePath entries are seeded in the (emulated) registry and removed afterwards.
    /// </summary>
    [Collection("ElvaRiaLibraryRegistry")]
    public class ServiceUpdaterTests : IDisposable
    {
        private const string LibraryKey = @"SOFTWARE\ElvaRia\ElvaRia Library";
        private const string ServicesKey = @"SYSTEM\CurrentControlSet\Services\";
        private const string HomeNs = "http://tempuri.org/CvHomeData.xsd";
        private const string UploadNs = "http://tempuri.org/CvLibraryData.xsd";

        private readonly string dir = Path.Combine(Path.GetTempPath(), "t062_" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
        private readonly object savedDataPath;

        public ServiceUpdaterTests()
        {
            Directory.CreateDirectory(dir);
            using (var key = Registry.LocalMachine.CreateSubKey(LibraryKey))
            {
                savedDataPath = key.GetValue("DataPath");
                key.SetValue("DataPath", dir);
            }
            RemoveService("ElvaRia Home Service");
            RemoveService("ElvaRia Online Upload Service");
        }

        public void Dispose()
        {
            RemoveService("ElvaRia Home Service");
            RemoveService("ElvaRia Online Upload Service");
            using (var key = Registry.LocalMachine.CreateSubKey(LibraryKey))
            {
                if (savedDataPath == null) key.DeleteValue("DataPath", false); else key.SetValue("DataPath", savedDataPath);
            }
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        private static void RemoveService(string name)
        {
            Registry.LocalMachine.DeleteSubKeyTree(ServicesKey + name, false);
        }

        private string Service(string name)
        {
            string exe = Path.Combine(dir, name.Replace(' ', '_'), "Service.exe");
            using (var key = Registry.LocalMachine.CreateSubKey(ServicesKey + name))
                key.SetValue("ImagePath", "\"" + exe + "\" -service");
            return Path.Combine(Path.GetDirectoryName(exe), "Logs");
        }

        private string Write(string relative, string text)
        {
            string path = Path.Combine(dir, relative);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
            return path;
        }

        private static string Xml(string root, string ns) { return "<" + root + " xmlns=\"" + ns + "\" />"; }

        private ServiceContainer Services()
        {
            var services = new ServiceContainer();
            services.AddService(typeof(ILibraryInfo), new LibraryServerInfo());
            services.AddService(typeof(CvCrypto), new CvCrypto());
            services.AddService(typeof(CvNetEx), new CvNetEx());
            return services;
        }

        private void SetUploadCredential()
        {
            using (var services = Services())
            using (var manager = new UploadCredentialManager { Services = services })
            {
                Directory.CreateDirectory(Path.Combine(dir, "Cache", "Configuration"));
                manager.SetCredential(new AccountInfo { UserName = "user1", Password = "pw" });
            }
        }

        [Fact]
        public void Update_runs_the_cleaners_in_order_and_releases_its_services()
        {
            string logs = Service("ElvaRia Home Service");
            string log = Write(Path.Combine(logs, "ElvaRiaHomeGeneralLog_1.log"), "x");
            string homeTemp = Path.Combine(Path.GetTempPath(), "ElvaRia", "ElvaRia Home Service");
            Directory.CreateDirectory(homeTemp);
            File.WriteAllText(Path.Combine(homeTemp, "download.tmp"), "x");
            SetUploadCredential();
            string sync = Write(Path.Combine("Cache", "Common", "File Sync", "SyncFile_01.xml"), Xml("CvLibraryData", UploadNs));
            var probe = new MemoryStream();
            var updater = new ServiceUpdater { Services = new ServiceContainer() };
            updater.Services.AddService(typeof(MemoryStream), probe);

            updater.Update();

            Assert.False(File.Exists(log));
            Assert.False(Directory.Exists(homeTemp));
            Assert.False(File.Exists(sync));
            Assert.Null(updater.Services);
            Assert.False(probe.CanRead); // disposed with the container
        }

        [Fact]
        public void Log_cleaner_deletes_the_home_logs_next_to_the_home_service()
        {
            string logs = Service("ElvaRia Home Service");
            string[] old = {
                Write(Path.Combine(logs, "ElvaRiaHomeConversionLog.log"), "x"),
                Write(Path.Combine(logs, "2019ElvaRiaHomeUploadLog_2.txt"), "x"),
                Write(Path.Combine(logs, "ElvaRia Home Service", "a.log"), "x") };
            string kept = Write(Path.Combine(logs, "ElvaRiaUploadLog.log"), "x");

            using (var services = Services())
                new LogFileCleaner { Services = services }.Update();

            Assert.All(old, f => Assert.False(File.Exists(f)));
            Assert.False(Directory.Exists(Path.Combine(logs, "ElvaRia Home Service")));
            Assert.True(File.Exists(kept));
        }

        [Fact]
        public void Log_cleaner_falls_back_to_the_upload_service_and_needs_a_service()
        {
            string uploadLogs = Path.Combine(dir, "ElvaRia_Online_Upload_Service", "Logs");
            string log = Write(Path.Combine(uploadLogs, "ElvaRiaHomeGeneralLog.log"), "x");

            using (var services = Services())
                new LogFileCleaner { Services = services }.Update();
            Assert.True(File.Exists(log)); // no service registered: nothing deleted

            Service("ElvaRia Online Upload Service");
            using (var services = Services())
                new LogFileCleaner { Services = services }.Update();
            Assert.False(File.Exists(log));
        }

        [Fact]
        public void Invalid_cache_xml_is_deleted_only_with_an_upload_credential()
        {
            string badNs = Write(Path.Combine("Cache", "user1", "CvLibraryCategoryData.xml"), Xml("CvLibraryData", HomeNs));
            string badRoot = Write(Path.Combine("Cache", "user1", "CvHomeData", "Record_1.xml"), Xml("CvLibraryData", HomeNs));
            string good = Write(Path.Combine("Cache", "user1", "CvRecordData", "Record_2.xml"), Xml("CvLibraryData", UploadNs));
            string broken = Write(Path.Combine("Cache", "Common", "File Sync", "SyncFile_02.xml"), "<CvLibraryData");
            string homeSync = Write(Path.Combine("Cache", "Common", "File Sync", "SyncFile_03.xml"), Xml("CvHomeData", HomeNs));

            using (var services = Services())
                new DeleteInvalidXmlFiles { Services = services }.Update();
            Assert.True(File.Exists(badNs), "no credential"); // no Upload credential yet

            SetUploadCredential();
            using (var services = Services())
                new DeleteInvalidXmlFiles { Services = services }.Update();

            Assert.False(File.Exists(badNs));
            Assert.False(File.Exists(badRoot));
            Assert.True(File.Exists(good), "good");
            Assert.True(File.Exists(broken), "broken");
            Assert.True(File.Exists(homeSync), "homeSync");
        }
    }
}
