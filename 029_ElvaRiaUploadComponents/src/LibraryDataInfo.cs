/*
 * Plain data holder for one stored data item: ID, encryption flag, size, checksum GUID and URI.
 */
using System;

namespace ElvaRia.Upload.Components
{
    public class LibraryDataInfo
    {
        public int ID { get; set; }

        public bool Encrypted { get; set; }

        public long Size { get; set; }

        public Guid Checksum { get; set; }

        public Uri Uri { get; set; }
    }
}
