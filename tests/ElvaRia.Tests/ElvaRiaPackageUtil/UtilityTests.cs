using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.ElvaRiaPackageUtil.Security;
using Microsoft.Win32;
using Xunit;

namespace ElvaRia.Tests.ElvaRiaPackageUtilTests
{
    // Tests that seed HKLM SOFTWARE\ElvaRia\ElvaRia Library run one at a time and restore the values they touch.
    [Collection("ElvaRiaLibraryRegistry")]
    public class UtilityTests : IDisposable
    {
        private const string KEY = @"SOFTWARE\ElvaRia\ElvaRia Library";
        private static readonly string[] Names = { "DatabasePath", "LibraryServerAppPath", "DataPath", "remoteDatabasePath", "remoteServerIP", "ProxyUser", "ProxyPass" };
        private readonly object[] saved = new object[Names.Length];
        private readonly string dir = Path.Combine(Path.GetTempPath(), "epu_" + Guid.NewGuid().ToString("N"));

        public UtilityTests()
        {
            Directory.CreateDirectory(dir);
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(KEY))
                for (int i = 0; i < Names.Length; i++) { saved[i] = key.GetValue(Names[i]); key.DeleteValue(Names[i], false); }
        }

        public void Dispose()
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(KEY))
                for (int i = 0; i < Names.Length; i++)
                    if (saved[i] == null) key.DeleteValue(Names[i], false); else key.SetValue(Names[i], saved[i]);
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        private static void Seed(string name, object value)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(KEY)) key.SetValue(name, value);
        }

        [Fact]
        public void EncryptFileRoundTripsInPlace()
        {
            string file = Path.Combine(dir, "content.bin");
            byte[] plain = new byte[70000];
            new Random(5).NextBytes(plain);
            File.WriteAllBytes(file, plain);
            using (var crypto = new CvCrypto())
            {
                crypto.EncryptFile(file);
                Assert.NotEqual(plain, File.ReadAllBytes(file));
                crypto.DecryptFile(file);
            }
            Assert.Equal(plain, File.ReadAllBytes(file));
        }

        [Fact]
        public void Base64PasswordRoundTripsAndSimpleDecryptReadsItsBytes()
        {
            using (var crypto = new CvCrypto())
            {
                string stored = crypto.EncryptTo64BaseString("s3cret-pw");
                Assert.NotEqual("s3cret-pw", stored);
                Assert.Equal("s3cret-pw", crypto.Decrypt64BaseString(stored));
                Assert.Equal("s3cret-pw", crypto.SimpleDecrypt(Convert.FromBase64String(stored)));
            }
        }

        [Fact]
        public void Md5FormsAgree()
        {
            string file = Path.Combine(dir, "data.bin");
            File.WriteAllBytes(file, new byte[] { 1, 2, 3, 4, 5, 6, 7, 8, 9 });
            using (var calc = new CvCalculator())
            using (var fs = File.OpenRead(file))
            {
                string hex = calc.MD5CalcFile(file);
                Assert.Equal(hex.ToLowerInvariant(), calc.MD5Calc(fs).ToString("N"));
                Assert.Equal(hex.ToLowerInvariant(), calc.MD5CalcFileToGuid(file).ToString("N"));
                Assert.Equal("900150983CD24FB0D6963F7D28E17F72", calc.Md5CalcStr("abc").ToUpperInvariant());
                Guid g;
                Assert.True(Guid.TryParse(calc.Md5CalcStr("42user"), out g));
            }
        }

        [Fact]
        public void CvNetExPathRules()
        {
            string app = Path.Combine(dir, "app");
            Directory.CreateDirectory(app);
            File.WriteAllText(Path.Combine(app, "CVDB.mdb"), "");
            Seed("LibraryServerAppPath", app);
            Seed("DataPath", Path.Combine(dir, "data"));
            Seed("remoteServerIP", "10.1.2.3");
            using (var net = new CvNetEx())
            {
                Assert.Equal(app + Path.DirectorySeparatorChar, net.GetLibraryServerExecutableDirPath());
                Assert.Equal(Path.Combine(app, "CVDB.mdb"), net.GetLibraryServerDatabasePath());
                Assert.Equal(Path.Combine(dir, "data") + Path.DirectorySeparatorChar, net.GetLibraryServerDataPath());
                Assert.True(net.IsLocalLibraryServer());
                Assert.Equal("10.1.2.3", net.GetRemoteServerIP());
                Assert.Equal(@"\\srv\ElvaRiaData$\", net.GetRemoteLibraryServerDataPath("srv"));
                Assert.Equal(@"\\srv\ElvaRiaLocalCache$\", net.GetRemoteLibraryServerLocalCacheDataPath("srv"));
                Assert.Equal(@"\\srv\ElvaRia$\CVDB.mdb", net.GetRemoteLibraryServerDatabasePath("srv"));
                Seed("DatabasePath", Path.Combine(dir, "missing.mdb"));
                Assert.Equal(Path.Combine(dir, "missing.mdb"), net.GetLibraryServerDatabasePath());
                Assert.False(net.IsLocalLibraryServer());
            }
        }

        [Fact]
        public void CredentialStoreRoundTripsInZalroNexForm()
        {
            using (var ctrl = new CvCredentialController())
            {
                ctrl.SetLibraryPlainCredential(@"corp\alice", "pw1");
                NetworkCredential c = ctrl.GetLibraryPlainCredential();
                Assert.Equal("alice", c.UserName);
                Assert.Equal("corp", c.Domain);
                Assert.Equal("pw1", c.Password);
            }
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(KEY))
                Assert.Equal("pw1", ZalroNex.Encryption.SimpleDecrypt((byte[])key.GetValue("ProxyPass")));
        }

        [Fact]
        public void TempFileControllerDeletesAutoDeleteFilesOnDispose()
        {
            string kept, removed, folder;
            using (var ctrl = new CvTempFileController(dir, "work"))
            {
                folder = ctrl.TempPath;
                removed = ctrl.GetTempFile(".txt", true);
                kept = ctrl.GetTempFile("txt", false);
                Assert.StartsWith(folder, removed);
                File.WriteAllText(removed, "x");
                File.WriteAllText(kept, "y");
                File.Move(kept, kept = Path.Combine(dir, "kept.txt"));
            }
            Assert.False(File.Exists(removed));
            Assert.False(Directory.Exists(folder));
            Assert.True(File.Exists(kept));
        }

        [Fact]
        public void ContentLicenceKeyIsRefused()
        {
            using (var lic = new CvLicense())
                Assert.Throws<NotSupportedException>(() => lic.GenerateCvdbLicenseKey(1));
        }

        [Fact]
        public void DurationsAndFrameFromFfmpegSample()
        {
            string sample = Path.Combine(dir, "sample.mp4");
            var make = new ProcessStartInfo("ffmpeg.exe", "-v error -f lavfi -i testsrc=duration=2:size=160x120:rate=10 -f lavfi -i sine=duration=2 -shortest -pix_fmt yuv420p \"" + sample + "\"") { UseShellExecute = false };
            try { using (var p = Process.Start(make)) p.WaitForExit(60000); }
            catch (System.ComponentModel.Win32Exception) { return; } // no ffmpeg here: nothing to probe
            using (var calc = new CvCalculator())
            {
                Assert.InRange(calc.CalculateVideoDuration(sample), 1.8, 2.2);
                Assert.InRange(calc.CalculateAudioDuration(sample), 1.8, 2.2);
                Assert.Equal(new System.Drawing.Size(160, 120), calc.CalculateVideoFrameSize(sample));
                Assert.Equal(4.0 / 3.0, calc.CalculateVideoAspectRatio(sample), 3);
                Assert.Equal(0, calc.CalculateVideoDuration(Path.Combine(dir, "none.mp4")));
            }
            string frame = Path.Combine(dir, "frame.bmp");
            CvImageProcessor.CreateFrameImage(sample, frame, 1.0);
            string jpg = Path.Combine(dir, "thumb.jpg");
            CvImageProcessor.ScaleToJpgImage(frame, jpg, 80, 80);
            using (var img = System.Drawing.Image.FromFile(jpg))
                Assert.Equal(new System.Drawing.Size(80, 60), img.Size);
        }
    }
}
