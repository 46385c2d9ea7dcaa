/*
 * Reads a file and deserializes it into T with XmlSerializer. A missing file throws, and XML that
 * does not match T makes Deserialize throw InvalidOperationException.
 */
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using JetBrains.Annotations;

namespace ElvaRia.LocalCache.Common.Utils
{
    public static class XmlHelper
    {
        public static T DeserializeFromFile<T>([NotNull] string fileName)
        {
            using (var fs = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read))
            using (var reader = XmlReader.Create(fs))
            {
                var ser = new XmlSerializer(typeof(T));
                return (T)ser.Deserialize(reader);
            }
        }
    }
}
