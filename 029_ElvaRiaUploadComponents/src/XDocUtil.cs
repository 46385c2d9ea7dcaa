/*
 * Loads an XML file into an XDocument. When the path is empty, missing or names a zero-length
 * file, it starts a new document with a 1.0 UTF-8 standalone declaration instead. SaveDocument
 * writes a document to the given path.
 */
namespace ElvaRia.Upload.Components {
    using System.IO;
    using System.Xml;
    using System.Xml.Linq;

    public static class XDocUtil {
        public static XDocument CreateOrOpenDocument(string filePath) {
            XDocument doc = LoadDocument(filePath);
            if (doc == null) {
                doc = new XDocument(new XDeclaration("1.0", "utf-8", "yes"));
            }

            return doc;
        }

        public static void SaveDocument(XDocument doc, string filePath) {
            doc.Save(filePath);
        }

        private static XDocument LoadDocument(string filePath) {
            if (string.IsNullOrEmpty(filePath) || !File.Exists(filePath)) {
                return null;
            }

            FileInfo fo = new FileInfo(filePath);
            if (fo.Length <= 0)
                return null;

            // FileShare.ReadWrite lets other processes keep the file open for writing during the
            // load. The null XmlResolver stops external resources from being fetched. Malformed
            // XML still throws from XDocument.Load.
            using (var fs = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            using (var xtr = new XmlTextReader(fs)) {
                xtr.XmlResolver = null;
                return XDocument.Load(xtr);
            }
        }
    }
}
