using System;
using System.IO;
using System.Linq;
using System.Text;

namespace ElvaRia.IO
{
    /// <summary>
    /// Path helpers for paths that may exceed MAX_PATH. The .NET Framework 4.8 runtime and Mono
    /// handle long paths themselves, so they work through System.IO.
    /// </summary>
    public static class LongPath
    {
        // The characters Windows refuses in a file name, plus those the running platform refuses.
        static readonly char[] InvalidFileNameChars =
            "\"<>|:*?\\/".ToCharArray()
            .Concat(Enumerable.Range(0, 32).Select(i => (char)i))
            .Concat(Path.GetInvalidFileNameChars())
            .Distinct().ToArray();

        public static string Combine(string path1, string path2)
        {
            return Path.Combine(path1, path2);
        }

        public static string Combine(string path1, string path2, string path3)
        {
            return Path.Combine(path1, path2, path3);
        }

        public static string Combine(string path1, string path2, string path3, string path4)
        {
            return Path.Combine(path1, path2, path3, path4);
        }

        public static string GetDirectoryName(string path)
        {
            return Path.GetDirectoryName(path);
        }

        public static string GetFileName(string path)
        {
            return Path.GetFileName(path);
        }

        public static bool IsPathRooted(string path)
        {
            return Path.IsPathRooted(path);
        }

        /// <summary>
        /// Makes a valid file name: each character not allowed in a file name becomes
        /// <paramref name="replacement"/>; with <paramref name="trim"/> leading and trailing
        /// white space and trailing dots are removed as well.
        /// </summary>
        public static string EscapeFileName(string name, string replacement, bool trim)
        {
            if (name == null)
                throw new ArgumentNullException("name");
            var builder = new StringBuilder(name.Length);
            foreach (char c in name)
            {
                if (Array.IndexOf(InvalidFileNameChars, c) >= 0)
                    builder.Append(replacement);
                else
                    builder.Append(c);
            }
            string result = builder.ToString();
            return trim ? result.Trim().TrimEnd('.').TrimEnd() : result;
        }
    }

    public static class LongPathFile
    {
        public static bool Exists(string path)
        {
            return File.Exists(path);
        }

        /// <summary>
        /// Moves a file. An existing destination is replaced only when <paramref name="overwrite"/>
        /// is set, else an IOException is thrown. <paramref name="progress"/>, when given, hears
        /// 100 (percent) once the move is done.
        /// </summary>
        public static void Move(string sourcePath, string destinationPath, bool overwrite, IProgress<int> progress)
        {
            if (overwrite && File.Exists(destinationPath) && !string.Equals(Path.GetFullPath(sourcePath), Path.GetFullPath(destinationPath), StringComparison.OrdinalIgnoreCase))
            {
                File.Delete(destinationPath);
            }
            File.Move(sourcePath, destinationPath);
            if (progress != null)
            {
                progress.Report(100);
            }
        }
    }

    public static class LongPathDirectory
    {
        public static void Create(string path)
        {
            Directory.CreateDirectory(path);
        }

        public static bool Exists(string path)
        {
            return Directory.Exists(path);
        }
    }
}
