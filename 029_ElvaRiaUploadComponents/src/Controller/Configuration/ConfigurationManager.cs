/*
 * Works out once, in the static constructor, where the shared home configuration XML file lives,
 * and gives derived managers protected helpers to load that file with its root element and
 * namespace or write a document back to it. Every failure is logged through CvLogger rather than
 * thrown. A caller therefore has to check what it gets back: a null document means the load did
 * not succeed.
 */
using System;
using System.Web.Services;
using System.Web.Services.Description;
using System.IO;
using System.Xml;
using System.Xml.Serialization;

using ElvaRiaPackageUtil.Log;

using ElvaRia.Upload.Components.Controller.Files;

namespace ElvaRia.Upload.Components.Controller.Configuration
{
    /// <summary>
    /// Base class for managing a configuration document that controls the
    /// behavior of a module.
    /// </summary>
    public abstract class ConfigurationManager : IDisposable
    {
        #region Constants used for Xml namespace and prefix
        /// <summary>
        /// Name space for the configuration document
        /// </summary>
        protected const string CONFIGURE_NAMESPACE = "http://tempuri.org/CvHomeData.xsd";

        /// <summary>
        /// Name of the root element in the configuration document
        /// </summary>
        protected const string ROOT_ELEMENT = "CvConfiguration";
        #endregion
        #region Constants and file path
        /// <summary>
        /// Folder and file name that are appended to the library server data path to form
        /// configFilePath.
        /// </summary>
        private const string CONFIGURE_DIR_NAME = "Configuration";
        private const string CONFIGURE_FILE_NAME = "CvHomeConfigure.xml";

        /// <summary>
        /// Path of the configuration file
        /// </summary>
        private static string configFilePath;
        #endregion

        private bool disposed;

        #region Constructor and Destructor

        /// <summary>
        /// Runs once per type before first use, so all derived managers share one path. If anything
        /// here throws, the error is logged and configFilePath stays null.
        /// </summary>
        static ConfigurationManager()
        {
            try
            {
                using (ElvaRiaPackageUtil.CvNetEx cvNet = new ElvaRiaPackageUtil.CvNetEx())
                {
                    // The format string puts no separator between basePath and "Cache\\". For a
                    // basePath of "D:\\Data\\" it yields
                    // "D:\\Data\\Cache\\Configuration\\CvHomeConfigure.xml", so basePath must end
                    // with a backslash.
                    string basePath = cvNet.GetLibraryServerDataPath();
                    //set the file path
                    ConfigurationManager.configFilePath = string.Format("{0}{1}{2}\\{3}",
                        basePath,"Cache\\", CONFIGURE_DIR_NAME, CONFIGURE_FILE_NAME);

                    CvLogger.RecordMessage(null,
                        "ElvaRia Home configuration file path: " + ConfigurationManager.configFilePath
                        ,"{8A108D29-8995-4ACA-A43F-4C9B9F53585A}");
                }
            }
            catch (Exception err)
            {
                CvLogger.RecordMessage(err, "Error occurs in ConfigurationManager constructor."
                    , "{A02DD36E-0A6F-4F75-A4BB-4F7485D3EC1E}");
            }
        }

        public ConfigurationManager()
        {
            this.disposed = false;
        }

        /// <summary>
        /// Destructor
        /// </summary>
        ~ConfigurationManager()
        {
            this.Dispose(false);
        }
        #endregion

        #region Protected/Private Method

        /// <summary>
        /// Dispose this object
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only sets the flag. The class holds nothing of its own to release, and overrides can
        /// call this to share the guard.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if(!this.disposed)
            {
                this.disposed = true;
            }
        }

        /// <summary>
        /// Load and return the configuration document
        /// </summary>
        /// <returns></returns>
        protected void LoadXmlDocument(out XmlDocument syncXmlDoc, out XmlNamespaceManager nsMgr, out string prefix)
        {
            // Each out value is set to null first so it is still assigned when the reader throws
            // and the catch returns normally. Callers must test syncXmlDoc for null.
            syncXmlDoc = null;

            nsMgr = null;
            prefix = null;

            try
            {
                //try to load the configure file
                XmlFileReader.LoadXmlDocument(ConfigurationManager.ROOT_ELEMENT, ConfigurationManager.CONFIGURE_NAMESPACE
                    , configFilePath, null, out syncXmlDoc, out nsMgr, out prefix);
            }
            catch (Exception err)
            {
                CvLogger.RecordMessage(err, "Error occurs while loading the home configuration file."
                    , "{C80C6B11-4F23-407C-A204-5CBA9B2244EB}");
            }
        }

        /// <summary>
        /// Save the configuration document to disk
        /// </summary>
        /// <param name="xmlDoc"></param>
        protected void SaveConfigureDocument(XmlDocument xmlDoc)
        {
            try
            {
                // A null document is skipped silently. Save overwrites whatever is at the shared
                // path.
                if(xmlDoc!=null)
                {
                    xmlDoc.Save(ConfigurationManager.configFilePath);
                }
            }
            catch (Exception err)
            {
                CvLogger.RecordMessage(err, "Error occurs while trying to save the home configuration file."
                    , "{48FA0E38-5CE4-49AF-8863-369BFDFFA5F3}");
            }
        }

        #endregion
    }
}
