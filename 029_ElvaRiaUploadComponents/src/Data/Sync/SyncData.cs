/*
 * Reads and writes the time of the last sync, in UTC, to an XML file next to the entry assembly,
 * under its own machine-wide mutex. The public methods supply the default path to private
 * overloads that do the work. Those overloads catch every exception, so a read returns null on any
 * failure and a failed write does nothing. A write converts the time to UTC and stores ToString()
 * text. A read parses that text and marks the result as UTC.
 */
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components.Controller.Files;
using System;
using System.IO;
using System.Reflection;
using System.Xml;

namespace ElvaRia.Upload.Components.Data.Sync
{
    public class SyncData
    {
        private const int ACQUIRE_MUTEX_TIMEOUT = 5000;
        /// <summary>
        /// A separate mutex from ScheduleManager's, so access to the sync data and to the schedule
        /// file do not wait on each other.
        /// </summary>
        private const string GLOBAL_MUTEX_ID = @"Global\{C6841363-AA3F-476E-A374-467DD92C7F20}";
        private const string DEFAULT_SYNCDATA_FILE_NAME = "ElvaRiaSyncData.xml";
        private const string XML_DOC_ROOT = "ConfigSet";
        private const string XML_NAMESPACE = "http://tempuri.org/ConfigSet.xsd";
        private const string XML_LASTSYNCDATETIMEUTC_ELEMENT = "LastSyncDateTimeUTC";

        private static MutexAccessToken GetAccessToken()
        {
            return new MutexAccessToken(SyncData.GLOBAL_MUTEX_ID)
            {
                MillisecondTimeout = ACQUIRE_MUTEX_TIMEOUT
            };
        }

        public static string GetDefaultSyncDataFilePath()
        {
            return Path.Combine(
                Path.GetDirectoryName(Assembly.GetEntryAssembly().Location).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar,
                DEFAULT_SYNCDATA_FILE_NAME);
        }

        public DateTime? ReadLastSyncDateTimeUTC()
        {
            string lastSyncDateTimePath = GetDefaultSyncDataFilePath();
            return this.ReadLastSyncDateTimeUTC(lastSyncDateTimePath);
        }

        /// <summary>
        /// The exceptions thrown inside the try, including this method's own IOException, are all
        /// caught below, so they only lead to the null result.
        /// </summary>
        private DateTime? ReadLastSyncDateTimeUTC(string configFilePath)
        {
            DateTime? result = null;

            try
            {
                if (string.IsNullOrEmpty(configFilePath))
                {
                    throw new IOException("No configuration file path is provided.");
                }
                if (!File.Exists(configFilePath))
                {
                    throw new FileNotFoundException(string.Format("Cannot find configuration file {0}", configFilePath));
                }

                string prefix = null;
                XmlDocument xmlDoc = null;
                XmlNamespaceManager nsMgr = null;

                // The token is disposed after loading, so the query runs without the mutex.
                using (MutexAccessToken access = SyncData.GetAccessToken())
                {
                    XmlFileReader.LoadXmlDocument(SyncData.XML_DOC_ROOT, SyncData.XML_NAMESPACE, configFilePath, access, out xmlDoc, out nsMgr, out prefix);
                }

                XmlElement lastSyncDateTimeElement = xmlDoc.SelectSingleNode(string.Format("/{0}:{1}/{0}:{2}", prefix, SyncData.XML_DOC_ROOT, XML_LASTSYNCDATETIMEUTC_ELEMENT), nsMgr) as XmlElement;
                // A missing element causes a NullReferenceException, and unparsable text causes a
                // FormatException; both are caught and give null. SpecifyKind labels the parsed
                // value as UTC without shifting it.
                result = DateTime.SpecifyKind(DateTime.Parse(lastSyncDateTimeElement.InnerText), DateTimeKind.Utc);
            }
            catch { }

            return result;
        }

        /// <summary>
        /// Creates the element in the root's namespace so that the prefixed XPath query finds it on
        /// later reads.
        /// </summary>
        private XmlElement CreateXmlElement(XmlDocument xmlDoc, XmlElement parentElement, string childElementName)
        {
            XmlElement childEle = xmlDoc.CreateElement(childElementName, xmlDoc.DocumentElement.NamespaceURI);
            parentElement.AppendChild(childEle);
            return childEle;
        }

        public void WriteLastSyncDateTimeUTC(DateTime lastSyncDateTime)
        {
            string lastSyncDateTimePath = GetDefaultSyncDataFilePath();
            this.WriteLastSyncDateTimeUTC(lastSyncDateTime, lastSyncDateTimePath);
        }

        /// <summary>
        /// Has no existence check of its own; any failure while loading, editing or saving is
        /// swallowed.
        /// </summary>
        private void WriteLastSyncDateTimeUTC(DateTime lastSyncDateTime, string configFilePath)
        {
            try
            {
                if (string.IsNullOrEmpty(configFilePath))
                {
                    throw new IOException("No configuration file path is provided.");
                }
                // ToUniversalTime treats Local and Unspecified values as local time and shifts
                // them to UTC.
                if (lastSyncDateTime.Kind != DateTimeKind.Utc)
                {
                    lastSyncDateTime = lastSyncDateTime.ToUniversalTime();
                }

                string prefix = null;
                XmlDocument xmlDoc = null;
                XmlNamespaceManager nsMgr = null;

                using (MutexAccessToken access = SyncData.GetAccessToken())
                {
                    XmlFileReader.LoadXmlDocument(SyncData.XML_DOC_ROOT, SyncData.XML_NAMESPACE, configFilePath, access, out xmlDoc, out nsMgr, out prefix);
                    XmlElement lastSyncDateTimeElement = xmlDoc.SelectSingleNode(string.Format("/{0}:{1}/{0}:{2}", prefix, SyncData.XML_DOC_ROOT, XML_LASTSYNCDATETIMEUTC_ELEMENT), nsMgr) as XmlElement;
                    if (lastSyncDateTimeElement == null)
                    {
                        lastSyncDateTimeElement = this.CreateXmlElement(xmlDoc, xmlDoc.DocumentElement, XML_LASTSYNCDATETIMEUTC_ELEMENT);
                    }
                    // ToString uses the current culture and records no kind; the read side depends
                    // on DateTime.Parse reading it back in the same culture.
                    lastSyncDateTimeElement.InnerText = lastSyncDateTime.ToString();

                    // Saved while the mutex is still held, so the load, edit and save form one
                    // step with respect to other holders.
                    CvFileController.PerformAction<string>(xmlDoc.Save, configFilePath, access);
                }
            }
            catch { }
        }
    }
}
