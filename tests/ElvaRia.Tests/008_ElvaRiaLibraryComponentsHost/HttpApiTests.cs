using System;
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Host;
using ElvaRia.Tests.UploadComponents;
using Xunit;

namespace ElvaRia.Tests.LibraryHost
{
    /// <summary>The host's JSON routes: database queries and deletion control.</summary>
    [Collection(HostCollection.Name)]
    public class HttpApiTests
    {
        private readonly HostFixture host;

        public HttpApiTests(HostFixture host)
        {
            this.host = host;
            if (host.Library.Categories.Count > 0)
                return;
            host.Library.Categories.Add(new LibraryCategoryData { Id = 1, ParentId = 0, Title = "Science" });
            host.Library.Categories.Add(new LibraryCategoryData { Id = 2, ParentId = 1, Title = "Physics" });
            host.Library.Records.Add(new LibraryRecordData { Id = 3, ParentId = 2, Title = "Atoms", ObjectType = 1, TrackingCode = "AB12" });
            host.Library.Records.Add(new LibraryRecordData { Id = 4, ParentId = 2, Title = "Quiz", ObjectType = 2 });
            host.Library.Records.Add(new LibraryRecordData { Id = 17, ParentId = 2, Title = "Waves", ObjectType = 1 });
            host.Library.Chapters.Add(new LibraryChapterData { Id = 30, ParentId = 3, Title = "One", FileExtension = ".mp4", Checksum = "C30", FileStatus = LibraryFileStatus.BinaryDeleteRequired | LibraryFileStatus.BinaryDeleted });
            host.Library.Chapters.Add(new LibraryChapterData { Id = 31, ParentId = 3, Title = "Two", FileExtension = ".mp4", Checksum = "C31", FileStatus = LibraryFileStatus.BinaryDeleteRequired | LibraryFileStatus.BinaryExists });
            host.Library.Chapters.Add(new LibraryChapterData { Id = 170, ParentId = 17, Title = "One", FileExtension = ".mp4", FileStatus = LibraryFileStatus.BinaryExists });
        }

        [Fact]
        public void Database_queries_answer_json_from_the_library_reader()
        {
            Response category = host.Request("GET /database/category/?id=1 HTTP/1.1");
            Assert.Equal("200 OK", category.Status);
            Assert.Equal("application/json", category.Headers["Content-Type"]);
            Assert.Equal(category.Body.Length.ToString(), category.Headers["Content-Length"]);
            Assert.Contains("\"title\":\"Science\"", category.Text);

            Assert.Contains("\"title\":\"Physics\"", host.Request("GET /database/category/?id=1&context=childCategory HTTP/1.1").Text);
            string videos = host.Request("GET /database/category/?id=2&context=childRecord&type=video HTTP/1.1").Text;
            Assert.Contains("\"trackingCode\":\"AB12\"", videos);
            Assert.DoesNotContain("Quiz", videos);
            Assert.Contains("\"checksum\":\"C31\"", host.Request("GET /database/record/?id=3&context=chapters HTTP/1.1").Text);
            Assert.Contains("\"title\":\"Waves\"", host.Request("GET /database/record/?id=17 HTTP/1.1").Text);
            Assert.Contains("\"fileExtension\":\".mp4\"", host.Request("GET /database/chapter/?id=170 HTTP/1.1").Text);

            string missing = host.Request("GET /database/category/?id=99 HTTP/1.1").Text;    // the cache's unfilled placeholder
            Assert.Contains("\"id\":99", missing);
            Assert.DoesNotContain("\"title\":\"", missing);
            Assert.Equal("500 Internal Server Error", host.Request("GET /database/category/?id=2&context=childRecord&type=audio HTTP/1.1").Status);
        }

        [Fact]
        public void Deletion_control_reads_readiness_from_FileStatus_bits_and_runs_a_session()
        {
            Assert.Equal("true", host.Request("GET /binary/delete/?cmd=isBinaryReadyToDelete&id=3 HTTP/1.1").Text);
            Assert.Equal("false", host.Request("GET /binary/delete/?cmd=isBinaryReadyToDelete&id=17 HTTP/1.1").Text);
            Assert.Equal("false", host.Request("GET /binary/delete/?cmd=isBinaryDeleted&id=3 HTTP/1.1").Text);
            Assert.Equal("false", host.Request("GET /binary/delete/?cmd=isBinaryReadyToDelete&id=99 HTTP/1.1").Text);

            Assert.Contains("Deletion process has not started.", host.Request("GET /binary/delete/?cmd=status HTTP/1.1").Text);
            Assert.Equal("[]", host.Request("GET /binary/delete/?cmd=processedRecords&count=5 HTTP/1.1").Text);
            Assert.Equal("500 Internal Server Error", host.Request("GET /binary/delete/?cmd=report HTTP/1.1").Status);
            Assert.Equal("500 Internal Server Error", host.Request("GET /binary/delete/?cmd=unknown HTTP/1.1").Status);

            using (var library = new RegistryValues(@"SOFTWARE\ElvaRia\ElvaRia Library", "RemoveBinaryData"))
            {
                library.Set("RemoveBinaryData", 0);
                Assert.Contains("Binary deletion is disabled.", host.Request("GET /binary/delete/?cmd=start&ids=17 HTTP/1.1").Text);
                library.Set("RemoveBinaryData", 1);
                Assert.Equal("true", host.Request("GET /binary/delete/?cmd=isBinaryDeletionEnabled HTTP/1.1").Text);
                Assert.Equal("200 OK", host.Request("GET /binary/delete/?cmd=start&ids=17 HTTP/1.1").Status);
                // The session runs in the background over the library rows (here in memory).
                string status = null;
                for (int i = 0; i < 100 && (status == null || !status.Contains("Completed") && !status.Contains("Failed")); i++, System.Threading.Thread.Sleep(50))
                    status = host.Request("GET /binary/delete/?cmd=status HTTP/1.1").Text;
                Assert.Contains("\"status\":\"BinaryDeletionCompleted\"", status);
                string report = host.Request("GET /binary/delete/?cmd=report&id=17 HTTP/1.1").Text;
                Assert.Contains("\"id\":170", report);
                Assert.Contains("Error: The chapter file was not found.", report);    // no binary 170.mp4: nothing deleted
                Assert.Contains("\"status\":" + (int)ProcessStatus.ProcessingError + ",\"title\":\"Waves\"", report);
                Assert.Equal("[17]", host.Request("GET /binary/delete/?cmd=processedRecords&count=5 HTTP/1.1").Text);
            }
        }

        [Fact]
        public void Ranges_routes_and_request_lines_follow_the_rules()
        {
            long start, length;
            HttpWebRequestUtil.FormatRange(1000, true, 100, 149, out start, out length);
            Assert.Equal(new[] { 100L, 50L }, new[] { start, length });
            HttpWebRequestUtil.FormatRange(1000, true, 100, null, out start, out length);
            Assert.Equal(new[] { 100L, 900L }, new[] { start, length });
            HttpWebRequestUtil.FormatRange(1000, true, 100, 5000, out start, out length);
            Assert.Equal(new[] { 100L, 900L }, new[] { start, length });
            HttpWebRequestUtil.FormatRange(1000, false, 100, 149, out start, out length);
            Assert.Equal(new[] { 0L, 1000L }, new[] { start, length });

            RequestSocketState state = HttpWebRequestUtil.GetState(null, "HEAD /Binary/Delete/?cmd=status HTTP/1.0\r\nConnection: Keep-Alive\r\nRange: bytes=-500\r\n\r\n");
            Assert.Equal(RequestSocketState.HttpVerbs.HEAD, state.HttpVerb);
            Assert.Equal(RequestSocketState.ProtocolTypes.Http, state.ProtocolType);
            Assert.Equal(new Version(1, 0), state.ProtocolTypeVersion);
            Assert.True(state.KeepAlive);
            Assert.False(state.Ranged);
            Assert.True(HttpWebRequestUtil.IsReferenceUrlInRouteExact(state, new[] { "binary/delete" }));
            Assert.False(HttpWebRequestUtil.IsReferenceUrlInRouteExact(state, new[] { "binary" }));
            Assert.True(HttpWebRequestUtil.IsReferenceUrlInRoute(state, new[] { "binary" }));
            Assert.Null(HttpWebRequestUtil.GetState(null, ""));
        }
    }
}
