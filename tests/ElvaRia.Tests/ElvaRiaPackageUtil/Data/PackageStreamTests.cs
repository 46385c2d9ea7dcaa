using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.CvReader;
using Xunit;

namespace ElvaRia.Tests.ElvaRiaPackageUtilTests
{
    /// <summary>
    /// .clk packages and the streams that read packaged and encrypted content.
    /// </summary>
    public class PackageStreamTests : IDisposable
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), "epup_" + Guid.NewGuid().ToString("N"));

        public PackageStreamTests()
        {
            Directory.CreateDirectory(dir);
        }

        public void Dispose()
        {
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        private static byte[] Bytes(int length, int seed)
        {
            var data = new byte[length];
            new Random(seed).NextBytes(data);
            return data;
        }

        private static string Md5(byte[] data)
        {
            using (var md5 = MD5.Create())
                return BitConverter.ToString(md5.ComputeHash(data)).Replace("-", "");
        }

        /// <summary>
        /// Writes a package in ClkFormat's layout: header, then each file's stored bytes.
        /// </summary>
        private static void WritePackage(string path, string attributes, params Tuple<string, string, byte[]>[] files)
        {
            var header = new StringBuilder("<ClkPackage " + attributes + ">");
            long offset = 0;
            foreach (var file in files)
            {
                header.AppendFormat("<{0} {1} Location=\"{{L}}\" Size=\"{2}\" Checksum=\"{3}\" />", file.Item1, file.Item2, file.Item3.Length, Md5(file.Item3));
            }
            header.Append("</ClkPackage>");
            // Locations are absolute: the data starts after the 8-byte preamble and the header.
            string text = header.ToString();
            int headerLength = Encoding.UTF8.GetByteCount(text.Replace("{L}", "0000000000"));
            offset = 8 + headerLength;
            foreach (var file in files)
            {
                int at = text.IndexOf("{L}", StringComparison.Ordinal);
                text = text.Substring(0, at) + offset.ToString("D10") + text.Substring(at + 3);
                offset += file.Item3.Length;
            }
            using (var writer = new BinaryWriter(File.Create(path)))
            {
                writer.Write(Encoding.ASCII.GetBytes(ClkFormat.Signature));
                writer.Write(Encoding.UTF8.GetByteCount(text));
                writer.Write(Encoding.UTF8.GetBytes(text));
                foreach (var file in files)
                    writer.Write(file.Item3);
            }
        }

        [Fact]
        public void ReadClkReadsTheHeaderAndExtractReturnsTheChapterBytes()
        {
            string path = Path.Combine(dir, "a.clk");
            byte[] chapter1 = Bytes(1000, 1), chapter2 = Bytes(300, 2), resource = Bytes(50, 3);
            WritePackage(path, "Title=\"Stars\" Package_Type=\"1\" Year=\"1999\" IsExportable=\"True\" DateBroadcast=\"2010-01-02T00:00:00\"",
                Tuple.Create("Chapter", "Number=\"1\" Title=\"One\" Extension=\".mp4\" Time=\"60\"", chapter1),
                Tuple.Create("Chapter", "Number=\"2\" Title=\"Two\" Extension=\".mp4\"", chapter2),
                Tuple.Create("Resource", "Number=\"1\" Title=\"Notes\" Extension=\".pdf\"", resource));

            using (var pkg = new ClkPackage())
            {
                pkg.ReadClk(path, false);

                Assert.Equal("Stars", pkg.Title);
                Assert.Equal(ClkPackage.ObjectType.Video, pkg.Package_Type);
                Assert.True(pkg.IsExportable);
                Assert.Equal(new DateTime(2010, 1, 2), pkg.DateBroadcast);
                Assert.Equal(new[] { 1, 2 }, pkg.Chapters.Select(c => c.Number));
                Assert.Equal(60, pkg.Chapters[0].Time);
                Assert.Equal(Md5(chapter2), pkg.Chapters[1].Checksum);

                string extracted = pkg.Chapters[1].Extract();
                Assert.Equal(chapter2, File.ReadAllBytes(extracted));
                File.Delete(extracted);
                extracted = pkg.Resources[0].Extract();
                Assert.Equal(resource, File.ReadAllBytes(extracted));
                File.Delete(extracted);
            }
        }

        [Fact]
        public void ExtractDecryptsTheMediaOfAnEncryptedPackage()
        {
            byte[] plain = Bytes(70000, 4);
            string chapterFile = Path.Combine(dir, "c.mp4");
            File.WriteAllBytes(chapterFile, plain);
            using (var crypto = new CvCrypto())
                crypto.EncryptFile(chapterFile);
            string path = Path.Combine(dir, "e.clk");
            WritePackage(path, "Title=\"Enc\" Package_Type=\"1\"", Tuple.Create("Chapter", "Number=\"1\" Extension=\".mp4\"", File.ReadAllBytes(chapterFile)));

            using (var pkg = new ClkPackage { PackageDataEncrypted = true })
            {
                pkg.ReadClk(path, false);
                string extracted = pkg.Chapters[0].Extract();
                Assert.Equal(plain, File.ReadAllBytes(extracted));
                File.Delete(extracted);
            }
        }

        [Fact]
        public void ReadClkRefusesAFileThatIsNoPackage()
        {
            string path = Path.Combine(dir, "x.clk");
            File.WriteAllBytes(path, Encoding.ASCII.GetBytes("not a package at all"));
            using (var pkg = new ClkPackage())
                Assert.Throws<InvalidDataException>(() => pkg.ReadClk(path, false));
        }

        [Fact]
        public void ContentMappedStreamWindowsNestAndSeek()
        {
            byte[] data = Enumerable.Range(0, 100).Select(i => (byte)i).ToArray();
            var inner = new MemoryStream(data);
            using (var outer = new ContentMappedStream(inner, 10, 50))
            using (var window = new ContentMappedStream(outer, 5, 20))
            {
                Assert.Equal(20, window.Length);
                var buffer = new byte[30];
                Assert.Equal(20, window.Read(buffer, 0, 30));
                Assert.Equal(15, buffer[0]);
                Assert.Equal(34, buffer[19]);
                Assert.Equal(0, window.Read(buffer, 0, 1));

                window.Seek(-2, SeekOrigin.End);
                Assert.Equal(33, window.ReadByte());
                window.Position = 0;
                Assert.Equal(15, window.ReadByte());
                outer.Position = 0;
                Assert.Equal(10, outer.ReadByte());
            }
            Assert.False(inner.CanRead);
        }

        [Fact]
        public void CvDecryptedFileStreamReadsWhatEncryptFileWrote()
        {
            byte[] plain = Bytes(65536 + 5000, 5);
            string file = Path.Combine(dir, "v.mp4");
            File.WriteAllBytes(file, plain);
            using (var crypto = new CvCrypto())
                crypto.EncryptFile(file);
            Assert.NotEqual(plain.Take(16), File.ReadAllBytes(file).Take(16));

            using (var stream = new CvDecryptedFileStream(file))
            {
                Assert.Equal(plain.Length, stream.Length);
                var read = new MemoryStream();
                stream.CopyTo(read);
                Assert.Equal(plain, read.ToArray());

                stream.Position = 65530;
                var buffer = new byte[12];
                Assert.Equal(12, stream.Read(buffer, 0, 12));
                Assert.Equal(plain.Skip(65530).Take(12), buffer);
            }
        }

        [Fact]
        public void CvDecryptedFileStreamPassesAShortFileThrough()
        {
            byte[] plain = Bytes(1000, 6);
            string file = Path.Combine(dir, "s.mp4");
            File.WriteAllBytes(file, plain);
            using (var crypto = new CvCrypto())
                crypto.EncryptFile(file);
            using (var stream = new CvDecryptedFileStream(new MemoryStream(File.ReadAllBytes(file))))
            {
                var read = new MemoryStream();
                stream.CopyTo(read);
                Assert.Equal(plain, read.ToArray());
            }
        }
    }
}
