// Stand-in for ComponentOne's C1.C1Zip (C1ZipFile, C1ZipEntryCollection, C1ZipEntry), which is not
// served: opening a zip file, listing its entries and extracting one, over System.IO.Compression.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;

namespace C1.C1Zip
{
    /// <summary>
    /// A zip file opened for reading.
    /// </summary>
    public class C1ZipFile : IDisposable
    {
        private ZipArchive archive;

        public C1ZipFile()
        {
            this.Entries = new C1ZipEntryCollection(this);
        }

        public C1ZipEntryCollection Entries { get; }

        internal ZipArchive Archive
        {
            get
            {
                if (this.archive == null)
                    throw new InvalidOperationException("No zip file is open.");
                return this.archive;
            }
        }

        /// <summary>
        /// Opens an existing zip file; throws when the file is missing or not a zip.
        /// </summary>
        public void Open(string fileName)
        {
            Close();
            FileStream stream = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read);
            try
            {
                this.archive = new ZipArchive(stream, ZipArchiveMode.Read, false);
            }
            catch
            {
                stream.Dispose();
                throw;
            }
        }

        public void Close()
        {
            if (this.archive != null)
            {
                this.archive.Dispose();
                this.archive = null;
            }
        }

        public void Dispose()
        {
            Close();
        }

        /// <summary>
        /// True when the file exists and reads as a zip archive.
        /// </summary>
        public static bool IsZipFile(string fileName)
        {
            try
            {
                using (ZipArchive zip = ZipFile.OpenRead(fileName))
                    return zip.Entries != null;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }

    /// <summary>
    /// The entries of an open zip file, in their stored order.
    /// </summary>
    public class C1ZipEntryCollection : IEnumerable<C1ZipEntry>
    {
        private readonly C1ZipFile owner;

        internal C1ZipEntryCollection(C1ZipFile owner)
        {
            this.owner = owner;
        }

        /// <summary>
        /// Writes the named entry to destFileName (overwritten when it exists).
        /// </summary>
        public void Extract(string entryName, string destFileName)
        {
            ZipArchiveEntry entry = this.owner.Archive.GetEntry(entryName);
            if (entry == null)
                throw new ArgumentException("The zip file has no entry " + entryName + ".", "entryName");
            string dir = Path.GetDirectoryName(Path.GetFullPath(destFileName));
            if (!Directory.Exists(dir))
                Directory.CreateDirectory(dir);
            entry.ExtractToFile(destFileName, true);
        }

        public IEnumerator<C1ZipEntry> GetEnumerator()
        {
            foreach (ZipArchiveEntry entry in this.owner.Archive.Entries)
                yield return new C1ZipEntry(entry);
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    /// <summary>
    /// One entry of a zip file.
    /// </summary>
    public class C1ZipEntry
    {
        private readonly ZipArchiveEntry entry;

        internal C1ZipEntry(ZipArchiveEntry entry)
        {
            this.entry = entry;
        }

        /// <summary>
        /// The entry's path inside the zip, with forward slashes.
        /// </summary>
        public string FileName
        {
            get { return this.entry.FullName; }
        }
    }
}
