/*
 * Reads the home schedule from an XML file whose path comes from the registry, producing a
 * HomeScheduleSettings with a frequency, a modified date and one entry per day of week.
 * GetScheduleSettings checks the path, loads the document through CvFileController, then runs
 * LoadScheduleInfo and LoadScheduleTime, which both write into the same settings object. Each
 * value is applied only when its element exists and parses, so anything missing or malformed
 * leaves the constructor's default in place. HomeScheduleSettings starts with all seven days
 * filled, and the time loader updates those entries.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;  // for FileNotFoundException, IOException

using Microsoft.Win32;

using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.ScheduleConfigure
{
    class HomeScheduleReader
    {
        /// <summary>
        /// Reads the home configuration file path from HKLM without write access; returns null when
        /// the key or the HomeConfigFile value is absent, so callers must check before passing it
        /// to GetScheduleSettings.
        /// </summary>
        public static string GetScheduleFilePath()
        {
            using (RegistryKey settingKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home", false))
            {
                if (settingKey != null)
                {
                    object result = settingKey.GetValue("HomeConfigFile");
                    if (result != null)
                        return result.ToString();
                }
            }
            return null;
        }

        /// <summary>
        /// Element names under the document root; every XPath below qualifies them with the prefix
        /// bound to the document's namespace.
        /// </summary>
        const string XML_DOC_ROOT = "ConfigSet";
        const string XML_NAMESPACE = "http://tempuri.org/ConfigSet.xsd";
        const string XML_HZ_ELEMENT = "Synchronization_Schedule";
        const string XML_HZ_DATE_MODIFIED = "DateModified";
        const string XML_HZ_FREQUENCY = "Frequency";
        const string XML_TIME_ELEMENT = "Synchronization_Schedule_Time";
        const string XML_TIME_DAY_OF_WEEK = "DayOfWeek";
        const string XML_TIME_START_TIME = "StartTime";
        const string XML_TIME_DURATION = "Duration";

        /// <summary>
        /// Start times are stored as minutes past midnight and anchored to today's date, e.g. 510
        /// gives today at 08:30, while 1500 rolls into tomorrow at 01:00.
        /// </summary>
        static DateTime GetStartTimeValue(int startTimeXmlValue)
        {
            return DateTime.Today.AddMinutes(startTimeXmlValue);
        }

        /// <summary>
        /// Throws IOException on a null or empty path and FileNotFoundException when the file is
        /// absent, but returns null if the document fails to load; a loaded file with no schedule
        /// elements still yields default settings.
        /// </summary>
        public HomeScheduleSettings GetScheduleSettings(string configFilePath)
        {

            if (string.IsNullOrEmpty(configFilePath))
            {
                throw new IOException("No configuration file path is provided.");
            }

            // check if file exists
            if (!File.Exists(configFilePath))
            {
                throw new FileNotFoundException(string.Format("Cannot find configuration file {0}", configFilePath));
            }

            HomeScheduleSettings settings = new HomeScheduleSettings();

            string nsPrefix = null;
            XmlDocument cDoc = null;
            XmlNamespaceManager nsMgr = null;

            // Supplies the namespace manager and prefix used by every XPath query in the two
            // loaders.
            bool success = CvFileController.TryLoadingXmlDocument(configFilePath, out cDoc, out nsMgr, out nsPrefix);
            if (!success)
            {
                return null;
            }

            LoadScheduleInfo(cDoc, nsMgr, nsPrefix, settings);
            LoadScheduleTime(cDoc, nsMgr, nsPrefix, settings);

            return settings;
        }

        /// <summary>
        /// Reads Frequency and DateModified from the Synchronization_Schedule element; without that
        /// element both keep their defaults.
        /// </summary>
        void LoadScheduleInfo(XmlDocument xmlDoc, XmlNamespaceManager nsMgr, string prefix, HomeScheduleSettings settings)
        {

            XmlElement elemInfo = xmlDoc.SelectSingleNode(string.Format("/{0}:{1}/{0}:{2}", prefix, XML_DOC_ROOT, XML_HZ_ELEMENT), nsMgr) as XmlElement;
            if (elemInfo == null)
            {
                return;
            }

            int frequencyIntValue = 0;
            XmlElement elemFrequency = elemInfo.SelectSingleNode(string.Format("{0}:{1}", prefix, XML_HZ_FREQUENCY), nsMgr) as XmlElement;
            // Enum.IsDefined rejects codes outside 0 to 4, so "7" or "abc" leaves Frequency at
            // Never.
            if ((elemFrequency != null) && !string.IsNullOrEmpty(elemFrequency.InnerText)
                && int.TryParse(elemFrequency.InnerText, out frequencyIntValue)
                && Enum.IsDefined(typeof(HomeScheduleFrequency), frequencyIntValue))
            {
                settings.Frequency = ((HomeScheduleFrequency)frequencyIntValue);
            }

            // DateModified
            DateTime dt;
            XmlElement elemDateModified = elemInfo.SelectSingleNode(string.Format("{0}:{1}", prefix, XML_HZ_DATE_MODIFIED), nsMgr) as XmlElement;
            // Parsed with the current culture's rules; an unparsable date keeps today's date from
            // the constructor.
            if ((elemDateModified != null) && !string.IsNullOrEmpty(elemDateModified.InnerText)
                && DateTime.TryParse(elemDateModified.InnerText, out dt))
            {
                settings.DateModified = dt;
            }
        }

        /// <summary>
        /// Walks every Synchronization_Schedule_Time element and merges its start time and duration
        /// into the entry for its day.
        /// </summary>
        void LoadScheduleTime(XmlDocument xmlDoc, XmlNamespaceManager nsMgr, string prefix, HomeScheduleSettings settings)
        {
            XmlNodeList nodeList = xmlDoc.SelectNodes(string.Format("/{0}:{1}/{0}:{2}", prefix, XML_DOC_ROOT, XML_TIME_ELEMENT), nsMgr);
            if ((nodeList != null) && (nodeList.Count > 0))
            {
                foreach (XmlElement elemTime in nodeList)
                {
                    HomeScheduleItem item = null;

                    // DayOfWeek - the day of week must exist
                    int dayOfWeekIntValue = 0;
                    XmlElement elemDayOfWeek = elemTime.SelectSingleNode(string.Format("{0}:{1}", prefix, XML_TIME_DAY_OF_WEEK), nsMgr) as XmlElement;
                    // DayOfWeek uses the .NET numbering, 0 for Sunday through 6 for Saturday; an
                    // element without a valid day leaves item null, so its start time and duration
                    // are ignored.
                    if ((elemDayOfWeek != null) && !string.IsNullOrEmpty(elemDayOfWeek.InnerText)
                        && int.TryParse(elemDayOfWeek.InnerText, out dayOfWeekIntValue)
                        && Enum.IsDefined(typeof(DayOfWeek), dayOfWeekIntValue))
                    {
                        DayOfWeek dayOfWeekValue = ((DayOfWeek)dayOfWeekIntValue);
                        // The constructor fills all seven days, so settings built by
                        // GetScheduleSettings always find the existing entry; the else branch only
                        // runs when ScheduleItems lacks the day. When two elements name the same
                        // day, the later one overwrites only the fields it manages to parse.
                        if (settings.ScheduleItems.ContainsKey(dayOfWeekValue))
                        {
                            item = settings.ScheduleItems[dayOfWeekValue];
                        }
                        else
                        {
                            item = new HomeScheduleItem();
                            item.DayOfWeek = dayOfWeekValue;
                            settings.ScheduleItems.Add(dayOfWeekValue, item);
                        }
                    }

                    // Start time
                    if (item != null)
                    {
                        int startTimeIntValue = 0;
                        XmlElement elemStartTime = elemTime.SelectSingleNode(string.Format("{0}:{1}", prefix, XML_TIME_START_TIME), nsMgr) as XmlElement;
                        if ((elemStartTime != null) && !string.IsNullOrEmpty(elemStartTime.InnerText)
                            && int.TryParse(elemStartTime.InnerText, out startTimeIntValue))
                        {
                            item.StartTime = GetStartTimeValue(startTimeIntValue);
                        }

                        // Duration
                        double time = 0;
                        XmlElement elemDuration = elemTime.SelectSingleNode(string.Format("{0}:{1}", prefix, XML_TIME_DURATION), nsMgr) as XmlElement;
                        // Parsed with the current culture and taken as is, with no range check.
                        if ((elemDuration != null) && !string.IsNullOrEmpty(elemDuration.InnerText)
                            && double.TryParse(elemDuration.InnerText, out time))
                        {
                            item.Duration = time;
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// Holds the parsed home schedule: frequency, modified date and one item per day, keyed by day.
    /// </summary>
    class HomeScheduleSettings
    {
        public HomeScheduleFrequency Frequency { get; set; }

        public DateTime DateModified { get; set; }

        public Dictionary<DayOfWeek, HomeScheduleItem> ScheduleItems { get; set; }
        /// <summary>
        /// Defaults to frequency Never, modified today, and a fresh item for each of the seven days
        /// so lookups by day find an entry.
        /// </summary>
        public HomeScheduleSettings()
        {
            Frequency = HomeScheduleFrequency.Never;
            DateModified = DateTime.Today;
            ScheduleItems = new Dictionary<DayOfWeek, HomeScheduleItem>();
            foreach (DayOfWeek v in Enum.GetValues(typeof(DayOfWeek)))
            {
                ScheduleItems.Add(v, new HomeScheduleItem() { DayOfWeek = v });
            }
        }
    }
}
