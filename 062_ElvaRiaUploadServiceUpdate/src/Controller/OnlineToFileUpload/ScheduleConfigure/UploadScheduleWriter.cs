/*
 * Writes an upload schedule into an XML configuration file and keeps that file's path in the
 * registry. ConvertHomeScheduleSettings turns settings from HomeScheduleReader into
 * UploadScheduleSettings, which SetScheduleSettings then saves: it creates the file if needed,
 * loads it, updates or adds the Upload_Schedule and per-day Upload_Schedule_Time elements, and
 * saves it back. Existing elements are found by XPath and their text replaced, and missing ones
 * are appended, so other content in the file stays in place. Start times are written as minutes
 * past midnight, the inverse of the reader's conversion.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using Microsoft.Win32;

using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.ScheduleConfigure
{
    class UploadScheduleWriter
    {
        public const string DEFAULT_SCHEDULE_FILE_NAME = "ElvaRiaUploadSchedule.xml";

        /// <summary>
        /// Returns the upload configuration path from the ConfigureFile value under HKLM, or null
        /// when the key or value is missing.
        /// </summary>
        public static string GetScheduleFilePath()
        {
            using (RegistryKey settingKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ElvaRia\ElvaRia Upload", false))
            {
                if (settingKey != null)
                {
                    object result = settingKey.GetValue("ConfigureFile");
                    if (result != null)
                        return result.ToString();
                }
            }
            return null;
        }

        /// <summary>
        /// CreateSubKey opens the key for writing, creating it first if absent, and each call
        /// overwrites the ConfigureFile value; this needs write access to HKLM.
        /// </summary>
        public static void SetScheduleFilePath(string scheduleFilePath)
        {
            using (RegistryKey settingKey = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Upload"))
            {
                if (settingKey != null)
                    settingKey.SetValue("ConfigureFile", scheduleFilePath);
            }
        }

        /// <summary>
        /// Element names and namespace for the upload file; the namespace is passed on only when
        /// the file has to be created.
        /// </summary>
        const string XML_DOC_ROOT = "UploadConfigure";
        const string XML_NAMESPACE = "http://tempuri.org/CvLibraryData.xsd";
        const string XML_HZ_ELEMENT = "Upload_Schedule";
        const string XML_HZ_DATE_MODIFIED = "DateModified";
        const string XML_HZ_FREQUENCY = "Frequency";
        const string XML_TIME_ELEMENT = "Upload_Schedule_Time";
        const string XML_TIME_DAY_OF_WEEK = "DayOfWeek";
        const string XML_TIME_START_TIME = "StartTime";
        const string XML_TIME_DURATION = "Duration";

        /// <summary>
        /// Copies each home item into a new upload item under the same day key, and maps frequency
        /// by its number, e.g. WeekendsOnly (3) becomes UploadScheduleFrequency.WeekendsOnly (3).
        /// The converted dictionary replaces the constructor's, so the result holds exactly the
        /// days present in homeSettings.
        /// </summary>
        public static UploadScheduleSettings ConvertHomeScheduleSettings(HomeScheduleSettings homeSettings)
        {
            Dictionary<DayOfWeek, UploadScheduleItem> uploadItemList = new Dictionary<DayOfWeek, UploadScheduleItem>();
            foreach (KeyValuePair<DayOfWeek, HomeScheduleItem> kv in homeSettings.ScheduleItems)
            {
                HomeScheduleItem homeItem = kv.Value;
                UploadScheduleItem item = new UploadScheduleItem();
                item.DayOfWeek = homeItem.DayOfWeek;
                item.Duration = homeItem.Duration;
                item.StartTime = homeItem.StartTime;
                uploadItemList.Add(kv.Key, item);
            }
            int frequency = ((int)homeSettings.Frequency);
            UploadScheduleFrequency uploadFrequency = ((UploadScheduleFrequency)frequency);
            UploadScheduleSettings uploadSettings = new UploadScheduleSettings();
            uploadSettings.DateModified = homeSettings.DateModified;
            uploadSettings.Frequency = uploadFrequency;
            uploadSettings.ScheduleItems = uploadItemList;
            return uploadSettings;
        }

        /// <summary>
        /// Inverse of the reader's start time: 08:30 gives 8*60+30 = 510; date and seconds are
        /// dropped, so a value read as 1500 (tomorrow 01:00) is written back as 60.
        /// </summary>
        static int GetStartTimeXmlValue(DateTime startTime)
        {
            return startTime.Hour * 60 + startTime.Minute;
        }

        /// <summary>
        /// Throws on a null or empty path or on null settings; otherwise the file ends up holding
        /// these settings, whether or not it existed before.
        /// </summary>
        public void SetScheduleSettings(UploadScheduleSettings settings, string configFilePath)
        {
            if (string.IsNullOrEmpty(configFilePath))
            {
                throw new IOException("No configuration file path is provided.");
            }

            if (settings == null)
            {
                throw new Exception("No configuration data is provided.");
            }

            // check if file exists
            CvFileController.CreateXmlDocumentIfNotExists(XML_DOC_ROOT, XML_NAMESPACE, configFilePath);

            string nsPrefix = null;
            XmlDocument cDoc = null;
            XmlNamespaceManager nsMgr = null;
            // Yields the document, namespace manager and prefix that the two save steps use in
            // their XPath queries.
            CvFileController.TryLoadingXmlDocument(configFilePath, out cDoc, out nsMgr, out nsPrefix);
            
            SaveScheduleInfo(cDoc, nsMgr, nsPrefix, settings);
            SaveScheduleTime(cDoc, nsMgr, nsPrefix, settings);
            // Nothing reaches disk until both save steps have finished updating the in-memory
            // document.
            cDoc.Save(configFilePath);
        }

        /// <summary>
        /// New elements take the root's namespace URI so that the prefixed XPath lookups find them
        /// on the next save or read.
        /// </summary>
        XmlElement CreateXmlElement(XmlDocument xmlDoc, XmlElement parentElement, string childElementName)
        {
            XmlElement tmpElem = xmlDoc.CreateElement(childElementName, xmlDoc.DocumentElement.NamespaceURI);
            parentElement.AppendChild(tmpElem);
            return tmpElem;
        }

        /// <summary>
        /// Ensures Upload_Schedule exists under the root and sets its DateModified and Frequency
        /// children, creating either child if missing.
        /// </summary>
        void SaveScheduleInfo(XmlDocument xmlDoc, XmlNamespaceManager nsMgr, string prefix, UploadScheduleSettings settings)
        {

            // handle Upload_Schedule
            XmlElement elemInfo = xmlDoc.SelectSingleNode(string.Format("/{0}:{1}/{0}:{2}", prefix, XML_DOC_ROOT, XML_HZ_ELEMENT), nsMgr) as XmlElement;
            if (elemInfo == null)
            {
                elemInfo = CreateXmlElement(xmlDoc, xmlDoc.DocumentElement, XML_HZ_ELEMENT);
            }

            // DateModified  
            XmlElement elemDateModified = elemInfo.SelectSingleNode(
                string.Format("{0}:{1}", prefix, XML_HZ_DATE_MODIFIED), nsMgr) as XmlElement;
            if (elemDateModified == null)
            {
                elemDateModified = CreateXmlElement(xmlDoc, elemInfo, XML_HZ_DATE_MODIFIED);
            }
            // Written in the current culture's short date format, so only the date part of
            // DateModified is saved.
            elemDateModified.InnerText = settings.DateModified.ToShortDateString();

            // Frequency 
            XmlElement elemFrequency = elemInfo.SelectSingleNode(
                string.Format("{0}:{1}", prefix, XML_HZ_FREQUENCY), nsMgr) as XmlElement;
            if (elemFrequency == null)
            {
                elemFrequency = CreateXmlElement(xmlDoc, elemInfo, XML_HZ_FREQUENCY);
            }
            // Stored as the numeric code, e.g. Daily is written as 1.
            elemFrequency.InnerText = ((int)settings.Frequency).ToString();
        }

        /// <summary>
        /// For each day in the settings, finds the time element whose DayOfWeek child equals that
        /// day's number, e.g. Tuesday matches [p:DayOfWeek='2'], or appends a new one under the
        /// root, then sets its three children.
        /// </summary>
        void SaveScheduleTime(XmlDocument xmlDoc, XmlNamespaceManager nsMgr, string prefix, UploadScheduleSettings settings)
        {
            // handle Upload_Schedule_Time
            foreach (KeyValuePair<DayOfWeek, UploadScheduleItem> kv in settings.ScheduleItems)
            {
                XmlElement elemTime = xmlDoc.SelectSingleNode(
                    string.Format("//{0}:{1}/{0}:{2}[{0}:{3}='{4}']", prefix, XML_DOC_ROOT, XML_TIME_ELEMENT, XML_TIME_DAY_OF_WEEK, ((int)kv.Key)), nsMgr) as XmlElement;
                if (elemTime == null)
                {
                    elemTime = CreateXmlElement(xmlDoc, xmlDoc.DocumentElement, XML_TIME_ELEMENT);
                }

                // DayOfWeek  
                XmlElement elemDayOfWeek = elemTime.SelectSingleNode(
                    string.Format("{0}:{1}", prefix, XML_TIME_DAY_OF_WEEK), nsMgr) as XmlElement;
                if (elemDayOfWeek == null)
                {
                    elemDayOfWeek = CreateXmlElement(xmlDoc, elemTime, XML_TIME_DAY_OF_WEEK);
                }
                // Freshly appended elements need this value so that the day-keyed lookup matches
                // them on the next save.
                elemDayOfWeek.InnerText = ((int)kv.Value.DayOfWeek).ToString();

                // StartTime  
                XmlElement elemStartTime = elemTime.SelectSingleNode(
                    string.Format("{0}:{1}", prefix, XML_TIME_START_TIME), nsMgr) as XmlElement;
                if (elemStartTime == null)
                {
                    elemStartTime = CreateXmlElement(xmlDoc, elemTime, XML_TIME_START_TIME);
                }
                elemStartTime.InnerText = GetStartTimeXmlValue(kv.Value.StartTime).ToString();

                // Duration 
                XmlElement elemDuration = elemTime.SelectSingleNode(
                    string.Format("{0}:{1}", prefix, XML_TIME_DURATION), nsMgr) as XmlElement;
                if (elemDuration == null)
                {
                    elemDuration = CreateXmlElement(xmlDoc, elemTime, XML_TIME_DURATION);
                }
                // Written with the current culture's number format, e.g. 24.0 becomes "24".
                elemDuration.InnerText = kv.Value.Duration.ToString();
            }
        }
    }
}
