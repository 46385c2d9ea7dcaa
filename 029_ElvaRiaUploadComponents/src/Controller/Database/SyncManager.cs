using System;
using System.ComponentModel.Design;
using System.IO;
using System.Xml;
using System.Xml.Linq;

using ElvaRia.Upload.Components.Controller.Files;
using ElvaRia.Upload.Components.Data;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Components.Controller.Database
{
    /// <summary>
    /// Base of the XML bookkeeping managers. Their files live under the library binary data folder
    /// (BinaryDirPath, with a trailing separator) and have the root element CvHomeData in the
    /// namespace http://tempuri.org/CvHomeData.xsd.
    /// </summary>
    public abstract class SyncManager : IServiceProvider, IDisposable
    {
        protected const string ROOT_ELEMENT = "CvHomeData";
        protected const string DOCUMENT_NAMESPACE = "http://tempuri.org/CvHomeData.xsd";

        private readonly ServiceContainer services;
        private bool disposed;

        /// <summary>
        /// The library binary data folder; it starts as the library server's data path.
        /// </summary>
        public virtual string BinaryDirPath { get; set; }

        protected SyncManager(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            using (var net = new CvNetEx())
            {
                BinaryDirPath = net.GetLibraryServerDataPath();
            }
        }

        public object GetService(Type serviceType)
        {
            return services.GetService(serviceType);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    services.Dispose();
                }
                disposed = true;
            }
        }

        /// <summary>
        /// A new, empty document (not yet saved).
        /// </summary>
        protected virtual XDocument CreateXDocument(string filePath)
        {
            XNamespace ns = DOCUMENT_NAMESPACE;
            // The xmlns attribute makes the namespace the root's default one (GetDefaultNamespace) before saving too.
            return new XDocument(new XDeclaration("1.0", "utf-8", null), new XElement(ns + ROOT_ELEMENT, new XAttribute("xmlns", DOCUMENT_NAMESPACE)));
        }

        /// <summary>
        /// The document in the file, or null when the file is missing or cannot be read.
        /// </summary>
        protected virtual XDocument LoadXDocument(string filePath)
        {
            if (!File.Exists(filePath))
            {
                return null;
            }
            try
            {
                using (var stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    return XDocument.Load(stream);
                }
            }
            catch (XmlException)
            {
                return null;
            }
        }

        protected virtual void SaveDocument(XDocument doc, string filePath)
        {
            CvFileController.CreateDirectoryIfNotExists(Path.GetDirectoryName(filePath));
            doc.Save(filePath);
        }

        /// <summary>
        /// Loads the file, or gives a new CvHomeData document when it is missing; prefix is bound to the
        /// document's namespace in nsMgr. With an access token the file is read under its mutex.
        /// </summary>
        protected void LoadXmlDocument(string filePath, MutexAccessToken accessToken, out XmlDocument xmlDoc, out XmlNamespaceManager nsMgr, out string prefix)
        {
            XmlFileReader.LoadXmlDocument(ROOT_ELEMENT, DOCUMENT_NAMESPACE, filePath, accessToken, out xmlDoc, out nsMgr, out prefix);
        }

        /// <summary>
        /// Appends a new child element, in the document's namespace, to parentElement.
        /// </summary>
        protected XmlElement CreateXmlElement(XmlDocument xmlDoc, XmlElement parentElement, string childElementName)
        {
            XmlElement childElement = xmlDoc.CreateElement(childElementName, xmlDoc.DocumentElement.NamespaceURI);
            parentElement.AppendChild(childElement);
            return childElement;
        }

        /// <summary>
        /// Saves the document, creating its folder; with an access token the file is written under its mutex.
        /// </summary>
        protected void SaveXmlDocument(string filePath, MutexAccessToken accessToken, XmlDocument xmlDoc)
        {
            CvFileController.CreateDirectoryIfNotExists(Path.GetDirectoryName(filePath));
            if (accessToken != null)
            {
                CvFileController.PerformAction<string>(xmlDoc.Save, filePath, accessToken);
            }
            else
            {
                xmlDoc.Save(filePath);
            }
        }
    }
}
