/*
 * Loads and saves ScheduleSettings in an XML configuration file. The file path comes from a
 * LocalMachine registry value; when saving and no path is stored, a file next to the entry
 * assembly is used and recorded in the registry. Each file access goes through
 * XmlFileReader.LoadXmlDocument under a MutexAccessToken on one machine-wide named mutex. Reading
 * releases the mutex before parsing. Writing holds it through loading, editing and saving through
 * CvFileController.PerformAction. Frequency and day of week are stored as enum integers, start
 * times as minutes after midnight, and durations as doubles. Reading overlays the XML values on
 * default settings; writing updates existing elements or creates the ones that are missing.
 */
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components.Controller.Files;
using Microsoft.Win32;
using System;
using System.IO;
using System.Reflection;
using System.Xml;

namespace ElvaRia.Upload.Components.Data.Schedule
{
    public class ScheduleManager : IDisposable
    {
        /// <summary>
        /// Milliseconds, handed to each MutexAccessToken as its MillisecondTimeout.
        /// </summary>
        private const int ACQUIRE_MUTEX_TIMEOUT = 5000;
        /// <summary>
        /// The "Global\" prefix puts the named mutex in the machine-wide kernel namespace, so it is
        /// shared across sessions by everything that opens this name.
        /// </summary>
        private const string GLOBAL_MUTEX_ID = @"Global\{D7E5B3AA-B36F-49EC-8249-EAF626BB27BE}";
        /// <summary>
        /// File name used by GetDefaultScheduleFilePath when the registry holds no path.
        /// </summary>
        public const string DEFAULT_SCHEDULE_FILE_NAME = "ElvaRiaHomeSyncConfig.xml";
        /// <summary>
        /// The expected root element and namespace are passed to LoadXmlDocument, which returns the
        /// prefix that every XPath query below uses.
        /// </summary>
        private const string XML_DOC_ROOT = "ConfigSet";
        private const string XML_NAMESPACE = "http://tempuri.org/ConfigSet.xsd";
        private const string XML_HZ_ELEMENT = "Synchronization_Schedule";
        private const string XML_HZ_DATE_MODIFIED = "DateModified";
        private const string XML_HZ_FREQUENCY = "Frequency";
        private const string XML_TIME_ELEMENT = "Synchronization_Schedule_Time";
        private const string XML_TIME_DAY_OF_WEEK = "DayOfWeek";
        private const string XML_TIME_START_TIME = "StartTime";
        private const string XML_TIME_DURATION = "Duration";

        /// <summary>
        /// Holds no resources between calls, so there is nothing to release.
        /// </summary>
        public void Dispose()
        {
        }

        /// <summary>
        /// Trims any trailing separator from the entry assembly's directory and adds exactly one
        /// back before combining it with the file name.
        /// </summary>
        public static string GetDefaultScheduleFilePath()
        {
            return Path.Combine(
                Path.GetDirectoryName(Assembly.GetEntryAssembly().Location).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar,
                DEFAULT_SCHEDULE_FILE_NAME);
        }
        
        /// <summary>
        /// Returns null when the key or the HomeConfigFile value is absent. The key is opened
        /// read-only.
        /// </summary>
        public static string GetScheduleFilePath()
        {
            string filePath = null;

            string keyPath = @"SOFTWARE\ElvaRia\ElvaRia Home";
            using (RegistryKey hzKey = Registry.LocalMachine.OpenSubKey(keyPath, false))
            {
                if (hzKey != null)
                {
                    object valObj = hzKey.GetValue("HomeConfigFile");
                    if (valObj != null)
                    {
                        filePath = valObj.ToString();
                    }
                }
            }
            return filePath;
        }

        /// <summary>
        /// CreateSubKey opens the key for writing, or creates it when it does not exist.
        /// </summary>
        public static void SetScheduleFilePath(string scheduleFilePath)
        {
            string keyPath = @"SOFTWARE\ElvaRia\ElvaRia Home";
            using (RegistryKey hzKey = Registry.LocalMachine.CreateSubKey(keyPath))
            {
                if (hzKey != null)
                {
                    hzKey.SetValue("HomeConfigFile", scheduleFilePath);
                }
            }
        }

        /// <summary>
        /// Keeps only the time of day in minutes. For example, 18:30 gives 18 * 60 + 30 = 1110;
        /// seconds and the date are dropped.
        /// </summary>
        public static int GetStartTimeXmlValue(DateTime startTime)
        {
            return startTime.Hour * 60 + startTime.Minute;
        }

        /// <summary>
        /// Inverse of GetStartTimeXmlValue: 1110 gives today at 18:30. Values of 1440 or more roll
        /// into later days.
        /// </summary>
        public static DateTime GetStartTimeValue(int startTimeXmlValue)
        {
            return DateTime.Today.AddMinutes(startTimeXmlValue);
        }

        /// <summary>
        /// Builds a new token on each call; callers dispose it through using, which ends their hold
        /// on the mutex.
        /// </summary>
        private static MutexAccessToken GetAccessToken()
        {
            return new MutexAccessToken(GLOBAL_MUTEX_ID)
            {
                MillisecondTimeout = ACQUIRE_MUTEX_TIMEOUT
            };
        }

        /// <summary>
        /// Throws IOException for a null or empty path and FileNotFoundException when the file is
        /// missing. Any element missing from the XML leaves the constructor default in place.
        /// </summary>
        public ScheduleSettings GetScheduleSettings(string configFilePath)
        {
            if (string.IsNullOrEmpty(configFilePath))
            {
                throw new IOException("No configuration file path is provided.");
            }
            if (!File.Exists(configFilePath))
            {
                throw new FileNotFoundException(string.Format("Cannot find configuration file {0}", configFilePath));
            }

            ScheduleSettings settings = new ScheduleSettings();

            string prefix = null;
            XmlDocument xmlDoc = null;
            XmlNamespaceManager nsMgr = null;

            // The token is disposed when the using block ends, so the loaded document is parsed
            // without holding the mutex.
            using (MutexAccessToken access = ScheduleManager.GetAccessToken())
            {
                XmlFileReader.LoadXmlDocument(ScheduleManager.XML_DOC_ROOT, ScheduleManager.XML_NAMESPACE, configFilePath, access, out xmlDoc, out nsMgr, out prefix);
            }

            this.LoadScheduleInfo(xmlDoc, nsMgr, prefix, settings);
            this.LoadScheduleTime(xmlDoc, nsMgr, prefix, settings);

            return settings;
        }

        /// <summary>
        /// When the registry holds no path, the overload receives null and throws IOException.
        /// Unlike SetScheduleSettings, there is no fallback to the default file here.
        /// </summary>
        public ScheduleSettings GetScheduleSettings()
        {
            string scheduleFilePath = GetScheduleFilePath();
            return this.GetScheduleSettings(scheduleFilePath);
        }

        private void LoadScheduleInfo(XmlDocument xmlDoc, XmlNamespaceManager nsMgr, string prefix, ScheduleSettings settings)
        {
            // With prefix p, this selects "/p:ConfigSet/p:Synchronization_Schedule". Only the
            // first match is read.
            XmlElement scheduleInfoElement = xmlDoc.SelectSingleNode(string.Format("/{0}:{1}/{0}:{2}", prefix, XML_DOC_ROOT, ScheduleManager.XML_HZ_ELEMENT), nsMgr) as XmlElement;
            if (scheduleInfoElement != null)
            {
                int iVal = 0;
                XmlElement frequencyElement = scheduleInfoElement.SelectSingleNode(string.Format("{0}:{1}", prefix, ScheduleManager.XML_HZ_FREQUENCY), nsMgr) as XmlElement;                
                // The value is accepted only when it parses as an integer that is a defined
                // ScheduleFrequency; otherwise the default Never is kept.
                if (frequencyElement != null 
                    && !string.IsNullOrEmpty(frequencyElement.InnerText)
                    && int.TryParse(frequencyElement.InnerText, out iVal)
                    && Enum.IsDefined(typeof(ScheduleFrequency), iVal))
                {
                    settings.Frequency = (ScheduleFrequency)iVal;
                }

                DateTime dtVal;
                XmlElement dateModifiedElement = scheduleInfoElement.SelectSingleNode(string.Format("{0}:{1}", prefix, ScheduleManager.XML_HZ_DATE_MODIFIED), nsMgr) as XmlElement;
                // Parsed with the current culture, matching ToShortDateString on save. Text that
                // does not parse leaves DateModified as today.
                if (dateModifiedElement != null 
                    && !string.IsNullOrEmpty(dateModifiedElement.InnerText)
                    && DateTime.TryParse(dateModifiedElement.InnerText, out dtVal))
                {
                    settings.DateModified = dtVal;
                }
            }
        }

        private void LoadScheduleTime(XmlDocument xmlDoc, XmlNamespaceManager nsMgr, string prefix, ScheduleSettings settings)
        {
            // Time elements are handled in document order. If two elements name the same day, the
            // later one overwrites the fields it contains.
            XmlNodeList scheduleTimeNodes = xmlDoc.SelectNodes(string.Format("/{0}:{1}/{0}:{2}", prefix, XML_DOC_ROOT, ScheduleManager.XML_TIME_ELEMENT), nsMgr);
            if (scheduleTimeNodes != null && scheduleTimeNodes.Count > 0)
            {
                foreach (XmlElement scheduleTimeNode in scheduleTimeNodes)
                {
                    ScheduleItem scheduleItem = null;
                    int iVal = 0;
                    XmlElement dayOfWeekElement = scheduleTimeNode.SelectSingleNode(string.Format("{0}:{1}", prefix, ScheduleManager.XML_TIME_DAY_OF_WEEK), nsMgr) as XmlElement;
                    // Only integers defined in DayOfWeek (0 to 6) are accepted. Otherwise
                    // scheduleItem stays null and the whole element is skipped.
                    if (dayOfWeekElement != null 
                        && !string.IsNullOrEmpty(dayOfWeekElement.InnerText)
                        && int.TryParse(dayOfWeekElement.InnerText, out iVal)
                        && Enum.IsDefined(typeof(DayOfWeek), iVal))
                    {
                        DayOfWeek dayOfWeek = (DayOfWeek)iVal;
                        // A fresh ScheduleSettings already holds all seven days, so this finds the
                        // default item and the XML values overwrite it.
                        if (settings.ScheduleItems.ContainsKey(dayOfWeek))
                        {
                            scheduleItem = settings.ScheduleItems[dayOfWeek];
                        }
                        else
                        {
                            scheduleItem = new ScheduleItem()
                            {
                                DayOfWeek = dayOfWeek
                            };
                            settings.ScheduleItems.Add(dayOfWeek, scheduleItem);
                        }
                    }
                    
                    if (scheduleItem != null)
                    {
                        // Reset so the duration step below starts from its own value.
                        iVal = 0;
                        XmlElement startTimeElement = scheduleTimeNode.SelectSingleNode(string.Format("{0}:{1}", prefix, ScheduleManager.XML_TIME_START_TIME), nsMgr) as XmlElement;
                        // For example, the text "1080" becomes 18:00 today. A missing or
                        // non-integer value keeps the default start.
                        if (startTimeElement != null
                            && !string.IsNullOrEmpty(startTimeElement.InnerText)
                            && int.TryParse(startTimeElement.InnerText, out iVal))
                        {
                            scheduleItem.StartTime = ScheduleManager.GetStartTimeValue(iVal);
                        }

                        double dVal = 0;
                        XmlElement durationElement = scheduleTimeNode.SelectSingleNode(string.Format("{0}:{1}", prefix, ScheduleManager.XML_TIME_DURATION), nsMgr) as XmlElement;
                        // Parsed with the current culture, as Duration.ToString writes it on save.
                        if (durationElement != null
                            && !string.IsNullOrEmpty(durationElement.InnerText)
                            && double.TryParse(durationElement.InnerText, out dVal))
                        {
                            scheduleItem.Duration = dVal;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The mutex is held from loading until saving, so no other holder of the same mutex can
        /// change the file between the read and the write. A null settings object raises a plain
        /// Exception.
        /// </summary>
        public void SetScheduleSettings(ScheduleSettings settings, string configFilePath)
        {
            if (string.IsNullOrEmpty(configFilePath))
            {
                throw new IOException("No configuration file path is provided.");
            }
            if (settings == null)
            {
                throw new Exception("No configuration data is provided.");
            }

            string prefix = null;
            XmlDocument xmlDoc = null;
            XmlNamespaceManager nsMgr = null;

            using (MutexAccessToken access = ScheduleManager.GetAccessToken())
            {
                XmlFileReader.LoadXmlDocument(ScheduleManager.XML_DOC_ROOT, ScheduleManager.XML_NAMESPACE, configFilePath, access, out xmlDoc, out nsMgr, out prefix);

                this.SaveScheduleInfo(xmlDoc, nsMgr, prefix, settings);
                this.SaveScheduleTime(xmlDoc, nsMgr, prefix, settings);
                
                // The save runs through PerformAction with the same access token, while the mutex
                // is still held.
                CvFileController.PerformAction<string>(xmlDoc.Save, configFilePath, access);
            }
        }

        /// <summary>
        /// When the registry has no path, the default path is computed and stored in the registry
        /// first, so later reads through GetScheduleSettings() find it.
        /// </summary>
        public void SetScheduleSettings(ScheduleSettings settings)
        {
            string scheduleFilePath = GetScheduleFilePath();
            if (string.IsNullOrEmpty(scheduleFilePath))
            {
                scheduleFilePath = GetDefaultScheduleFilePath();
                SetScheduleFilePath(scheduleFilePath);                
            }
            this.SetScheduleSettings(settings, scheduleFilePath);
        }

        /// <summary>
        /// The new element is created in the root's namespace. Without it, the prefixed XPath
        /// queries would not match it, and every save would add another copy.
        /// </summary>
        private XmlElement CreateXmlElement(XmlDocument xmlDoc, XmlElement parentElement, string childElementName)
        {
            XmlElement childEle = xmlDoc.CreateElement(childElementName, xmlDoc.DocumentElement.NamespaceURI);
            parentElement.AppendChild(childEle);
            return childEle;
        }

        /// <summary>
        /// Finds or creates the schedule element and its two children, then overwrites their text.
        /// DateModified is written as a short date in the current culture, so only the date part is
        /// kept.
        /// </summary>
        private void SaveScheduleInfo(XmlDocument xmlDoc, XmlNamespaceManager nsMgr, string prefix, ScheduleSettings settings)
        {
            XmlElement scheduleInfoElement = xmlDoc.SelectSingleNode(string.Format("/{0}:{1}/{0}:{2}", prefix, XML_DOC_ROOT, ScheduleManager.XML_HZ_ELEMENT), nsMgr) as XmlElement;
            if (scheduleInfoElement == null)
            {
                scheduleInfoElement = this.CreateXmlElement(xmlDoc, xmlDoc.DocumentElement, ScheduleManager.XML_HZ_ELEMENT);
            }

            XmlElement dateModifiedElement = scheduleInfoElement.SelectSingleNode(string.Format("{0}:{1}", prefix, ScheduleManager.XML_HZ_DATE_MODIFIED), nsMgr) as XmlElement;
            if (dateModifiedElement == null)
            {
                dateModifiedElement = this.CreateXmlElement(xmlDoc, scheduleInfoElement, ScheduleManager.XML_HZ_DATE_MODIFIED);
            }
            dateModifiedElement.InnerText = settings.DateModified.ToShortDateString();

            XmlElement frequencyElement = scheduleInfoElement.SelectSingleNode(string.Format("{0}:{1}", prefix, ScheduleManager.XML_HZ_FREQUENCY), nsMgr) as XmlElement;
            if (frequencyElement == null)
            {
                frequencyElement = this.CreateXmlElement(xmlDoc, scheduleInfoElement, ScheduleManager.XML_HZ_FREQUENCY);
            }
            frequencyElement.InnerText = ((int)settings.Frequency).ToString();
        }

        private void SaveScheduleTime(XmlDocument xmlDoc, XmlNamespaceManager nsMgr, string prefix, ScheduleSettings settings)
        {            
            foreach (var item in settings.ScheduleItems)
            {
                // Selects the time element whose DayOfWeek child has the day's integer. With
                // prefix p, Friday gives
                // "//p:ConfigSet/p:Synchronization_Schedule_Time[p:DayOfWeek='5']". A new element
                // is created when none matches.
                XmlElement scheduleTimeElement = xmlDoc.SelectSingleNode(string.Format("//{0}:{1}/{0}:{2}[{0}:{3}='{4}']", prefix, XML_DOC_ROOT, XML_TIME_ELEMENT, XML_TIME_DAY_OF_WEEK, (int)item.Key), nsMgr) as XmlElement;
                if (scheduleTimeElement == null)
                {
                    scheduleTimeElement = this.CreateXmlElement(xmlDoc, xmlDoc.DocumentElement, ScheduleManager.XML_TIME_ELEMENT);
                }

                XmlElement dayOfWeekElement = scheduleTimeElement.SelectSingleNode(string.Format("{0}:{1}", prefix, ScheduleManager.XML_TIME_DAY_OF_WEEK), nsMgr) as XmlElement;
                if (dayOfWeekElement == null)
                {
                    dayOfWeekElement = this.CreateXmlElement(xmlDoc, scheduleTimeElement, ScheduleManager.XML_TIME_DAY_OF_WEEK);
                }
                // Writes the DayOfWeek stored on the item, not the dictionary key. The two agree
                // when the items come from the ScheduleSettings constructor.
                dayOfWeekElement.InnerText = ((int)item.Value.DayOfWeek).ToString();

                XmlElement startTimeElement = scheduleTimeElement.SelectSingleNode(string.Format("{0}:{1}", prefix, ScheduleManager.XML_TIME_START_TIME), nsMgr) as XmlElement;
                if (startTimeElement == null)
                {
                    startTimeElement = this.CreateXmlElement(xmlDoc, scheduleTimeElement, ScheduleManager.XML_TIME_START_TIME);
                }
                // Stored as minutes after midnight; for example, 18:00 is written as "1080".
                startTimeElement.InnerText = GetStartTimeXmlValue(item.Value.StartTime).ToString();

                XmlElement durationElement = scheduleTimeElement.SelectSingleNode(string.Format("{0}:{1}", prefix, ScheduleManager.XML_TIME_DURATION), nsMgr) as XmlElement;
                if (durationElement == null)
                {
                    durationElement = this.CreateXmlElement(xmlDoc, scheduleTimeElement, ScheduleManager.XML_TIME_DURATION);
                }
                // Written with the current culture; for example, 13 becomes "13".
                durationElement.InnerText = item.Value.Duration.ToString();
            }
        }
    }
}
