using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using ElvaRia.Data.Local;
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Host;
using ElvaRia.Library.Components.Host.Controllers;
using Xunit;

namespace ElvaRia.Tests.LibraryHost
{
    [CollectionDefinition(Name, DisableParallelization = true)]
    public class HostCollection : ICollectionFixture<HostFixture>
    {
        public const string Name = "008 library host";
    }

    /// <summary>
    /// The host services as Program.Main builds them (HostServiceProvider + the loopback TCP server), on a
    /// temporary library folder, with the Jet library reader replaced by in-memory rows (Library).
    /// </summary>
    public sealed class HostFixture : IDisposable
    {
        private readonly string[] savedPaths = { LibraryInfo.DatabaseFilePath, LibraryInfo.BinaryDirPath, LibraryInfo.LocalCacheDirPath };
        private readonly TcpServerParameters para;
        private readonly ITcpServer server;

        public string Dir { get; } = Path.Combine(Path.GetTempPath(), "t008_" + Guid.NewGuid().ToString("N"));
        public string FilesDir { get { return Path.Combine(Dir, "Data", "Files"); } }
        public string MediaDir { get { return Path.Combine(Dir, "Cache", "Cache", "Home", "Media"); } }
        public ServiceContainer Services { get; }
        public MemoryLibrary Library { get; } = new MemoryLibrary();
        public string Address { get { return "http://127.0.0.1:" + para.Port; } }

        public HostFixture()
        {
            Directory.CreateDirectory(FilesDir);
            Directory.CreateDirectory(MediaDir);
            LibraryInfo.DatabaseFilePath = Path.Combine(Dir, "CVDB.mdb");
            LibraryInfo.BinaryDirPath = Path.Combine(Dir, "Data") + Path.DirectorySeparatorChar;
            LibraryInfo.LocalCacheDirPath = Path.Combine(Dir, "Cache") + Path.DirectorySeparatorChar;
            // 006's factories read their endpoints once per process: the host's online clients go to the stand-in.
            ElvaRia.Tests.LibraryApiClient.Online.Start();
            Services = (ServiceContainer)HostServiceProvider.CreateBasicServices(null);
            Services.RemoveService(typeof(ILibraryDataReader));
            Services.AddService(typeof(ILibraryDataReader), Library);
            para = new TcpServerParameters { Address = IPAddress.Loopback, Port = ServerUtil.GetLocalPort() };
            server = ElvaRia.Library.Components.Host.Program.Start(Services, para);
        }

        public void Dispose()
        {
            server.Stop(para);
            LibraryInfo.DatabaseFilePath = savedPaths[0];
            LibraryInfo.BinaryDirPath = savedPaths[1];
            LibraryInfo.LocalCacheDirPath = savedPaths[2];
            try { Directory.Delete(Dir, true); } catch (IOException) { }
        }

        /// <summary>Sends one raw request line (plus headers) and reads the answer until the server closes.</summary>
        public Response Request(string requestLine, params string[] headers)
        {
            using (var client = new TcpClient())
            {
                client.Connect(IPAddress.Loopback, para.Port);
                client.ReceiveTimeout = 20000;
                var stream = client.GetStream();
                byte[] request = Encoding.ASCII.GetBytes(requestLine + "\r\n" + string.Concat(headers.Select(h => h + "\r\n")) + "\r\n");
                stream.Write(request, 0, request.Length);
                var all = new MemoryStream();
                stream.CopyTo(all);
                return new Response(all.ToArray());
            }
        }
    }

    public class Response
    {
        public string Status;
        public Dictionary<string, string> Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public byte[] Body;
        public string Text { get { return Encoding.UTF8.GetString(Body); } }

        public Response(byte[] raw)
        {
            int end = 0;
            while (end + 3 < raw.Length && !(raw[end] == '\r' && raw[end + 1] == '\n' && raw[end + 2] == '\r' && raw[end + 3] == '\n'))
                end++;
            string[] lines = Encoding.ASCII.GetString(raw, 0, end).Split(new[] { "\r\n" }, StringSplitOptions.None);
            Status = lines[0].Substring(lines[0].IndexOf(' ') + 1);
            foreach (string line in lines.Skip(1))
                Headers[line.Substring(0, line.IndexOf(':'))] = line.Substring(line.IndexOf(':') + 1).Trim();
            Body = raw.Skip(Math.Min(raw.Length, end + 4)).ToArray();
        }
    }

    /// <summary>In-memory library rows in place of the Jet database (which does not run under Mono).</summary>
    public class MemoryLibrary : ILibraryDataReader
    {
        public List<LibraryCategoryData> Categories = new List<LibraryCategoryData>();
        public List<LibraryRecordData> Records = new List<LibraryRecordData>();
        public List<LibraryChapterData> Chapters = new List<LibraryChapterData>();

        public LibraryCategoryData GetCategory(int categoryId) { return Categories.FirstOrDefault(c => c.Id == categoryId); }
        public LibraryCategoryData[] GetChildCategories(int categoryId) { return Categories.Where(c => c.ParentId == categoryId).ToArray(); }
        public LibraryRecordData[] GetChildRecords(int categoryId) { return Records.Where(r => r.ParentId == categoryId).ToArray(); }
        public LibraryRecordData GetRecord(int recordId) { return Records.FirstOrDefault(r => r.Id == recordId); }
        public LibraryChapterData[] GetChildChapters(int recordId) { return Chapters.Where(c => c.ParentId == recordId).ToArray(); }
        public LibraryChapterData GetChapter(int chapterId) { return Chapters.FirstOrDefault(c => c.Id == chapterId); }
        public int[] GetRecordIdsByLibraryFileStatus(LibraryFileStatus libraryFileStatus) { throw new NotSupportedException(); }
    }
}
