using System;
using System.IO;
using System.Threading;
using System.Xml;

using ElvaRia.Upload.Components.Data;

namespace ElvaRia.Upload.Components.Controller.Files
{
    /// <summary>
    /// Loads the product's namespaced XML files and gives a namespace manager in which a prefix is bound
    /// to the document element's namespace, for XPath queries of the form /prefix:Root/prefix:Child.
    /// </summary>
    public static class XmlFileReader
    {
        /// <summary>The prefix that stands for the document namespace in the XPath queries.</summary>
        public const string DocumentPrefix = "cv";

        /// <summary>
        /// Loads the file (under the access token's mutex when one is given); a missing file gives a new
        /// document with the root element in the given namespace.
        /// </summary>
        public static void LoadXmlDocument(string rootElement, string xmlNamespace, string filePath, MutexAccessToken accessToken,
            out XmlDocument xmlDoc, out XmlNamespaceManager nsMgr, out string prefix)
        {
            if (!TryLoadingXmlDocument(filePath, accessToken, out xmlDoc, out nsMgr, out prefix))
            {
                xmlDoc = new XmlDocument { XmlResolver = null };
                xmlDoc.AppendChild(xmlDoc.CreateXmlDeclaration("1.0", "utf-8", null));
                xmlDoc.AppendChild(xmlDoc.CreateElement(rootElement, xmlNamespace));
                CreateNamespaceManager(xmlDoc, out nsMgr, out prefix);
            }
        }

        /// <summary>
        /// Loads an existing file; false (and null outputs) when it is missing or cannot be read.
        /// </summary>
        public static bool TryLoadingXmlDocument(string filePath, MutexAccessToken accessToken,
            out XmlDocument xmlDoc, out XmlNamespaceManager nsMgr, out string prefix)
        {
            xmlDoc = null;
            nsMgr = null;
            prefix = null;
            try
            {
                if (string.IsNullOrEmpty(filePath) || !File.Exists(filePath))
                {
                    return false;
                }
                XmlDocument doc = CvFileController.GetXmlDocument(filePath, accessToken);
                if (doc.DocumentElement == null)
                {
                    return false;
                }
                xmlDoc = doc;
                CreateNamespaceManager(xmlDoc, out nsMgr, out prefix);
                return true;
            }
            catch (ThreadAbortException)
            {
                throw;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, string.Format("Cannot load XML file {0}", filePath), "{3F0C8F0B-6E43-4B5C-9C57-0E6B1F3B7A21}");
                xmlDoc = null;
                return false;
            }
        }

        private static void CreateNamespaceManager(XmlDocument xmlDoc, out XmlNamespaceManager nsMgr, out string prefix)
        {
            prefix = DocumentPrefix;
            nsMgr = new XmlNamespaceManager(xmlDoc.NameTable);
            nsMgr.AddNamespace(prefix, xmlDoc.DocumentElement.NamespaceURI);
        }
    }
}
