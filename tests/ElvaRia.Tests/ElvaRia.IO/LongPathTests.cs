using System;
using System.IO;
using ElvaRia.IO;
using Xunit;

namespace ElvaRia.Tests.SharedLibraries
{
    public class LongPathTests
    {
        [Fact]
        public void EscapeFileName_ReplacesInvalidCharactersAndTrims()
        {
            Assert.Equal("News_ 10_30 _Part 1_", LongPath.EscapeFileName("News: 10/30 \"Part 1\"", "_", false));
            Assert.Equal("Whatnext", LongPath.EscapeFileName("  What*next?.. ", "", true));
        }

        [Fact]
        public void Combine_JoinsPartsAndRootedPartStartsOver()
        {
            Assert.Equal(Path.Combine(Path.Combine(Path.Combine("data", "Shared"), "DVR"), "Title"), LongPath.Combine("data", "Shared", "DVR", "Title"));
            string rooted = Path.GetTempPath();
            Assert.Equal(Path.Combine(rooted, "x"), LongPath.Combine("data", rooted, "x"));
            Assert.Equal("x", LongPath.GetFileName(LongPath.Combine("data", "x")));
        }

        [Fact]
        public void Move_ReplacesAnExistingFileOnlyWhenAsked()
        {
            string dir = Path.Combine(Path.GetTempPath(), "longpath" + Guid.NewGuid().ToString("N"));
            LongPathDirectory.Create(dir);
            try
            {
                string source = Path.Combine(dir, "a.txt"), target = Path.Combine(dir, "b.txt");
                File.WriteAllText(source, "new");
                File.WriteAllText(target, "old");

                Assert.Throws<IOException>(() => LongPathFile.Move(source, target, false, null));
                int reported = 0;
                LongPathFile.Move(source, target, true, new Progress(p => reported = p));

                Assert.False(LongPathFile.Exists(source));
                Assert.Equal("new", File.ReadAllText(target));
                Assert.Equal(100, reported);
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }

        sealed class Progress : IProgress<int>
        {
            readonly Action<int> _report;
            public Progress(Action<int> report) { _report = report; }
            public void Report(int value) { _report(value); }
        }
    }
}
