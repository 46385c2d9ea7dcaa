// Stand-in data of the ElvaRia library server: the library database rows (categories, records, chapters
// with their FileStatus bits) and the online settings its command socket answers from. Given by the test
// or by a data file (XmlSerializer form of this class) passed to LibraryServer.exe.
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ElvaRia.Stubs.LibraryServer
{
    [XmlRoot("libraryServer")]
    public class LibraryServerData
    {
        public class Category { [XmlAttribute] public int Id; [XmlAttribute] public int ParentId; [XmlAttribute] public string Title; }
        public class Record { [XmlAttribute] public int Id; [XmlAttribute] public int ParentId; [XmlAttribute] public string Title; [XmlAttribute] public int ObjectType; [XmlAttribute] public string TrackingCode; }
        public class Chapter { [XmlAttribute] public int Id; [XmlAttribute] public int ParentId; [XmlAttribute] public string Title; [XmlAttribute] public string FileExtension; [XmlAttribute] public string Checksum; [XmlAttribute] public int FileStatus; }

        public List<Category> Categories = new List<Category>();
        public List<Record> Records = new List<Record>();
        public List<Chapter> Chapters = new List<Chapter>();

        /// <summary>Answer of IsBinaryDeletionEnabled.</summary>
        public bool BinaryDeletionEnabled = true;

        /// <summary>The SSO page; command 38 answers it with "?user=DOMAIN\USER" of the request appended.</summary>
        public string SsoUrl;
        public bool SsoAvailable = true;

        /// <summary>The online player; command 39 answers BASE + tracking code for a record that has that code.</summary>
        public string OnlineBaseUrl;
    }
}
