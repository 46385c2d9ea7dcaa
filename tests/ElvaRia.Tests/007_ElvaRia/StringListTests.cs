using System;
using System.Collections.Generic;
using System.IO;
using ElvaRia.Library.Components.Client.Controllers;
using Xunit;

namespace ElvaRia.Tests.LibraryClient
{
    public class StringListTests : IDisposable
    {
        private readonly Guid id = Guid.NewGuid();

        public void Dispose()
        {
            LibraryServerHost.DeleteStoredList(id);
        }

        [Fact]
        public void The_list_is_kept_in_its_file_and_expires_after_its_valid_period()
        {
            using (var list = new StringList(id) { Name = "urls" })
            {
                list.Initialize(new Dictionary<string, bool> { { "a", true } });
                list.Add("b", false);
                list.Add("a", false);    // present: ignored
                list.Remove("c");
                Assert.False(list.IsExpired());
                list.ValidPeriod = TimeSpan.Zero;
                System.Threading.Thread.Sleep(20);
                Assert.True(list.IsExpired());
            }

            using (var loaded = new StringList(id))
            {
                Assert.Equal(new Dictionary<string, bool> { { "a", true }, { "b", false } }, loaded.GetValues());
                loaded.Remove("a");
                Assert.False(loaded.Contains("a"));
                loaded.Reset();
            }
            using (var reset = new StringList(id))
                Assert.Empty(reset.GetValues());
        }

        [Fact]
        public void A_corrupt_file_is_deleted_and_gives_an_empty_list()
        {
            string path = Path.Combine(IoUtil.GetTypeStorageDirPath(typeof(StringList)), id + ".xml");
            File.WriteAllText(path, "<not-a-list");
            using (var list = new StringList(id))
                Assert.Empty(list.GetValues());
            Assert.False(File.Exists(path));
        }
    }
}
