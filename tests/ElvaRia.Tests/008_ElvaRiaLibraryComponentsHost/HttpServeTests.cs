using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Host;
using ElvaRiaPackageUtil;
using Xunit;

namespace ElvaRia.Tests.LibraryHost
{
    /// <summary>The host's HTTP routes, over a real socket: binaries, package chapters, cached media.</summary>
    [Collection(HostCollection.Name)]
    public class HttpServeTests
    {
        private readonly HostFixture host;

        public HttpServeTests(HostFixture host)
        {
            this.host = host;
        }

        private static byte[] Data(int length, int seed)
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

        [Fact]
        public void Binary_is_served_decrypted_whole_or_by_range_and_a_missing_one_is_404()
        {
            byte[] plain = Data(70000, 1);
            string path = Path.Combine(host.FilesDir, "5.mp4");
            File.WriteAllBytes(path, plain);
            new CvCrypto().EncryptFile(path);
            Assert.NotEqual(plain.Take(16), File.ReadAllBytes(path).Take(16));

            Response whole = host.Request("GET /binary/5.mp4 HTTP/1.1");
            Assert.Equal("200 OK", whole.Status);
            Assert.Equal("video/mp4", whole.Headers["Content-Type"]);
            Assert.Equal(plain, whole.Body);

            // An end past the data (as a player seeking near the end asks) gets the rest of the file.
            Response part = host.Request("GET /binary/5.mp4 HTTP/1.1", "Range: bytes=65530-70010");
            Assert.Equal("206 Partial Content", part.Status);
            Assert.Equal("bytes 65530-69999/70000", part.Headers["Content-Range"]);
            Assert.Equal(plain.Skip(65530), part.Body);
            Assert.Equal(part.Body.Length.ToString(), part.Headers["Content-Length"]);

            Assert.Equal("404 Not Found", host.Request("GET /binary/6.mp4 HTTP/1.1").Status);
        }

        [Fact]
        public void Package_chapter_is_found_by_header_checksum_or_by_hashing_its_bytes()
        {
            byte[] one = Data(3000, 2), two = Data(2000, 3);
            WritePackage("pack.clk", "ABC123", one, two);
            // Chapters with the same bytes, in one package or in two (written before the first request: the host lists
            // the package folder once).
            byte[] same = Data(1500, 5), other = Data(1200, 6), third = Data(900, 7);
            WritePackage("twins.clk", null, same, same, other);
            WritePackage("copy.clk", null, same, third);

            Response byHeader = host.Request("GET /binary/package/a.mp4?fileName=pack.clk&checksum=abc123 HTTP/1.1", "Range: bytes=100-3050");
            Assert.Equal("206 Partial Content", byHeader.Status);
            Assert.Equal(one.Skip(100), byHeader.Body);
            Assert.Equal(byHeader.Body.Length.ToString(), byHeader.Headers["Content-Length"]);

            Response byHash = host.Request("GET /binary/package/b.mp4?fileName=pack.clk&checksum=" + Md5(two) + " HTTP/1.1");
            Assert.Equal("200 OK", byHash.Status);
            Assert.Equal(two, byHash.Body);

            Assert.Equal("404 Not Found", host.Request("GET /binary/package/c.mp4?fileName=pack.clk&checksum=" + Md5(one) + "00 HTTP/1.1").Status);
            Assert.Equal("404 Not Found", host.Request("GET /binary/package/c.mp4?fileName=other.clk&checksum=abc123 HTTP/1.1").Status);

            Response twins = host.Request("GET /binary/package/t.mp4?fileName=twins.clk&checksum=" + Md5(other) + " HTTP/1.1");
            Assert.Equal("200 OK", twins.Status);
            Assert.Equal(other, twins.Body);
            Response copy = host.Request("GET /binary/package/c.mp4?fileName=copy.clk&checksum=" + Md5(third) + " HTTP/1.1");
            Assert.Equal("200 OK", copy.Status);
            Assert.Equal(third, copy.Body);
        }

        /// <summary>
        /// A .clk package of the given chapters. Only the first chapter may have a header checksum; the others are found
        /// by hashing their bytes.
        /// </summary>
        private void WritePackage(string name, string firstChecksum, params byte[][] chapters)
        {
            Func<long, string> xml = start => "<ClkPackage Title=\"Pack\">" + string.Concat(chapters.Select((c, i) => string.Format(
                "<Chapter Number=\"{0}\" Extension=\".mp4\"{3} Location=\"{1:D10}\" Size=\"{2}\"/>", i + 1, start + chapters.Take(i).Sum(p => p.Length), c.Length,
                i == 0 && firstChecksum != null ? " Checksum=\"" + firstChecksum + "\"" : ""))) + "</ClkPackage>";
            long first = 8 + Encoding.UTF8.GetByteCount(xml(0));
            byte[] header = Encoding.UTF8.GetBytes(xml(first));
            using (var writer = new BinaryWriter(File.Create(Path.Combine(host.Dir, "Data", name))))
            {
                writer.Write(Encoding.ASCII.GetBytes("CLK1"));
                writer.Write(header.Length);
                writer.Write(header);
                foreach (byte[] chapter in chapters)
                    writer.Write(chapter);
            }
        }

        [Fact]
        public void Cached_media_answers_GET_and_HEAD_with_ranges()
        {
            Guid checksum = Guid.NewGuid();
            byte[] media = Data(4000, 4);
            File.WriteAllBytes(Path.Combine(host.MediaDir, "CV_" + checksum.ToString("N").ToUpper() + "_MP4_720.cache"), media);
            string url = "/media/CV_" + checksum.ToString("N") + "_mp4_720.mp4?route=A46F45F47B37415F9D321F2D34D85642";

            Response get = host.Request("GET " + url + " HTTP/1.1", "Range: bytes=3950-4049");
            Assert.Equal("206 Partial Content", get.Status);
            Assert.Equal(media.Skip(3950), get.Body);
            Assert.Equal("50", get.Headers["Content-Length"]);

            Response head = host.Request("HEAD " + url + " HTTP/1.1");
            Assert.Equal("200 OK", head.Status);
            Assert.Equal("4000", head.Headers["Content-Length"]);
            Assert.Empty(head.Body);

            Assert.Equal("404 Not Found", host.Request("GET " + url.Replace("_720", "_480") + " HTTP/1.1").Status);
            Assert.Equal("", host.Request("GET " + url.Split('?')[0] + " HTTP/1.1").Status);    // no route key: no handler
        }

        [Theory]
        [InlineData("/media/CV_{0}_mp4_720.mp4?route=A46F45F47B37415F9D321F2D34D85642", "Cache/Cache/Home/Media/CV_{1}_MP4_720.cache")]
        [InlineData("/binary/{0}.mp4", "Data/Files/{0}.mp4")]
        public void A_file_cut_short_while_it_is_sent_ends_the_answer(string url, string file)
        {
            string name = Guid.NewGuid().ToString("N");
            string path = Path.Combine(host.Dir, string.Format(file, name, name.ToUpper()));
            File.WriteAllBytes(path, new byte[16 << 20]);
            using (var client = new TcpClient { ReceiveBufferSize = 4096, ReceiveTimeout = 20000 })
            {
                client.Connect(IPAddress.Loopback, new Uri(host.Address).Port);
                var stream = client.GetStream();
                byte[] request = Encoding.ASCII.GetBytes("GET " + string.Format(url, name) + " HTTP/1.1\r\n\r\n");
                stream.Write(request, 0, request.Length);
                var all = new MemoryStream();
                byte[] buffer = new byte[4096];
                int read;
                while (all.Length < 100000 && (read = stream.Read(buffer, 0, buffer.Length)) > 0)
                    all.Write(buffer, 0, read);     // the body has begun: the server has the file open
                // The file is rewritten shorter (as a cache refresh does) while the server still sends it.
                using (var shorter = new FileStream(path, FileMode.Open, FileAccess.Write, FileShare.ReadWrite))
                    shorter.SetLength(1000);
                stream.CopyTo(all);
                Response cut = new Response(all.ToArray());
                Assert.Equal((16 << 20).ToString(), cut.Headers["Content-Length"]);
                Assert.True(cut.Body.Length < 16 << 20);
            }
        }
    }
}
