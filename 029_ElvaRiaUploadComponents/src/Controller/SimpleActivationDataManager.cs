/*
 * Reads an activation key from an XML file that sits in the same directory as DatabaseFilePath.
 * The interface method builds that file's path and passes it to a private reader, which loads the
 * document and returns the key attribute of the first "custom" element. A service container
 * chained to the parent provider answers IServiceProvider lookups and is released on disposal.
 * DatabaseFilePath must be set before the key is requested.
 */
using ElvaRia.Components.ProfileManager;
using System;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;

namespace ElvaRia.Upload.Components.Controller
{
    internal class SimpleActivationDataManager : IDisposable, IServiceProvider, IActivationDataManager
    {
        private bool disposed;

        private ServiceContainer services;

        private const string DEFAULT_ACTIVATION_FILE_NAME = "activation.cvlic";

        public string DatabaseFilePath
        {
            get;
            set;
        }

        public SimpleActivationDataManager(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        ~SimpleActivationDataManager()
        {
            Dispose(false);
        }

        /// <summary>
        /// Runs only once, whether called from Dispose or the finalizer: it disposes the container,
        /// ignores any exception from that, and sets the flag so later calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    this.services.Dispose();
                }
                catch
                {
                }
                disposed = true;
            }
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            return null;
        }

        string IActivationDataManager.GetActivationKey()
        {
            // GetDirectoryName drops the file name, so a DatabaseFilePath of data/app.db gives
            // data/activation.cvlic.
            string text = Path.Combine(Path.GetDirectoryName(this.DatabaseFilePath), "activation.cvlic");
            return this.GetActivationKey(text);
        }

        private string GetActivationKey(string filePath)
        {
            if (!File.Exists(filePath))
            {
                throw new FileNotFoundException("Cannot find activation file. " + filePath);
            }
            // Descendants searches the whole tree, so the first "custom" element at any depth
            // wins; a missing element or attribute returns null, while a missing file throws.
            XElement xElement = Enumerable.FirstOrDefault<XElement>(this.GetDocument(filePath).Root.Descendants("custom"));
            if (xElement == null)
            {
                return null;
            }
            XAttribute xAttribute = xElement.Attribute("key");
            if (xAttribute == null)
            {
                return null;
            }
            return xAttribute.Value;
        }

        private XDocument GetDocument(string filePath)
        {
            // ReadWrite sharing lets the file be read while another handle has it open for
            // writing.
            using (FileStream input = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                // With namespaces off, prefixed names load without declarations; a null resolver
                // stops external references from being fetched.
                XmlTextReader reader = new XmlTextReader(input)
                {
                    Namespaces = false,
                    XmlResolver = null
                };
                using (XmlTextReader reader2 = reader)
                {
                    return XDocument.Load(reader2);
                }
            }
        }
    }
}
