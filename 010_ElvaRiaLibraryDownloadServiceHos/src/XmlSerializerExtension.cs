/*
 * Reads and writes XML files through a given XmlSerializer. Each file is opened with shared
 * read-write access, so other handles can stay open on it.
 */
using System.IO;
using System.ServiceModel;
using System.Xml.Serialization;

namespace ElvaRia.Library.DownloadService.Host
{
    internal static class XmlSerializerExtension
    {
        public static T LoadContent<T>(this XmlSerializer serializer, string filePath)
        {
            // FileMode.Open requires the file to exist. The deserialized object is cast to T,
            // which throws InvalidCastException if it is another type.
            using (var fs = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                return (T)serializer.Deserialize(fs);
            }
        }

        public static void SaveContent<T>(this XmlSerializer serializer, RecordContent record, string filePath)
        {
            // FileMode.Create truncates an existing file or creates a new one before the record is
            // serialized.
            using (var fs = new FileStream(filePath, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite))
            {
                serializer.Serialize(fs, record);
            }
        }
    }
}
