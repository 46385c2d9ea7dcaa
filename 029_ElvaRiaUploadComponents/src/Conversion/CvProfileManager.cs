/*
 * Supplies conversion settings. Whether high-quality conversion is on and which H264 encoder to
 * use are each read once and cached in a static nullable field. Two graph flags are stored under
 * the ElvaRia Home key in HKEY_LOCAL_MACHINE, read by GetGraphSettings and written by
 * SaveGraphSettings. The remaining members choose a conversion profile file by the source video's
 * aspect ratio: they load entries from an XML configuration, match the ratio exactly or to the
 * nearest of three built-in ratios, and fall back to built-in profiles written to disk. Those
 * members are marked obsolete as errors, so code that is not itself obsolete cannot call them.
 */
namespace ElvaRia.Upload.Components.Conversion
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.IO;
    using System.Xml;
    using CaptureAndConvert;
    using ElvaRia.Upload.Components.Controller;
    using ElvaRia.Upload.Components.Properties;
    using ElvaRiaPackageUtil;
    using Microsoft.Win32;

    public class CvProfileManager
    {
        /// <summary>
        /// Gets or sets the path of directory that store the default conversion profiles.
        /// </summary>
        /// <value>The path of directory that store profiles.</value>
        [Obsolete("H264 conversion uses predefined conversion profile.", true)]
        public static string DefaultProfileDirPath { get; set; }

        /// <summary>
        /// Gets or sets the path of profile configure file.
        /// </summary>
        /// <value>The path of profile configure file.</value>
        [Obsolete("H264 conversion uses predefined conversion profile.", true)]
        public static string ProfileConfigureFilePath { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether [high quality conversion enabled].
        /// </summary>
        /// <value><c>true</c> if [high quality conversion enabled]; otherwise, <c>false</c>.</value>
        public static bool HighQualityConversionEnabled
        {
            get
            {
                // The application setting is read on first access only. After a set, the assigned
                // value is returned and the setting is not read again.
                if (!highQualityConversionEnabled.HasValue)
                {
                    highQualityConversionEnabled = Settings.Default.HighQualityConversionEnabled;
                }

                return highQualityConversionEnabled.Value;
            }

            set
            {
                highQualityConversionEnabled = value;
            }
        }

        /// <summary>
        /// Gets or sets the H264 encoder option.
        /// </summary>
        /// <value>The H264 encoder option.</value>
        public static H264Encoder H264EncoderOption
        {
            get
            {
                // The registry is read on first access and the result is cached, including the
                // default value used when the registry value is missing or unparsable. Later
                // registry changes are not picked up by this property.
                if (!h264EncoderOption.HasValue)
                {
                    h264EncoderOption = GetH264EncoderSettings();
                }

                return h264EncoderOption.Value;
            }

            set
            {
                h264EncoderOption = value;
            }
        }

        [Obsolete("H264 conversion uses predefined conversion profile.", true)]
        public static void RestoreDefaultProfile()
        {
            // Rewrites every built-in profile file, replacing any existing ones.
            RestoreDefaultProfile(true);
        }

        [Obsolete("H264 conversion uses predefined conversion profile.", true)]
        public static string GetConversionProfile(string sourceFilePath, ProfileType profileType)
        {
            // Example: a 720x480 frame gives 1.5. If the XML list has no entry for 1.5, the
            // nearest built-in ratio, 14/9, is looked up in the XML list. If that also fails,
            // missing built-in files are written and the path to cbr128_14_9.prx in
            // DefaultProfileDirPath is returned.
            double AR = 0.0;
            string profileName = null;
            Size videoFrameSize = Size.Empty;

            LoadXmlProfileList(profileType);

            using (CvCalculator cal = new CvCalculator())
            {
                videoFrameSize = cal.CalculateVideoFrameSize(sourceFilePath);
            }

            // A zero height leaves AR at 0, which GetClosestAspectRatio returns unchanged, so the
            // final lookup falls back to the 4:3 profile cbr128.prx.
            if (videoFrameSize.Height > 0)
            {
                AR = videoFrameSize.Width * 1.0 / videoFrameSize.Height;
            }

            profileName = GetXmlProfileNameByAspectRatio(AR);

            if (string.IsNullOrEmpty(profileName))
            {
                profileName = GetXmlProfileNameByAspectRatio(GetClosestAspectRatio(AR));
            }

            if (string.IsNullOrEmpty(profileName))
            {
                // With overwritten false, only built-in files that are missing are written.
                RestoreDefaultProfile(false);
                profileName = GetDefaultProfileNameByAspectRatio(GetClosestAspectRatio(AR));
            }

            return Path.Combine(DefaultProfileDirPath, profileName);
        }

        /// <summary>
        /// Reads the two flags from the ElvaRia Home key. A value counts as true when it parses as
        /// an integer of 1 or more. Missing or unparsable values keep the defaults of a new
        /// ConversionGraphSettings.
        /// </summary>
        public static ConversionGraphSettings GetGraphSettings()
        {
            ConversionGraphSettings graphSettings = new ConversionGraphSettings();

            // OpenSubKey opens the key read-only and returns null when it is missing, so the
            // defaults are returned.
            using (RegistryKey regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia Home", false))
            {
                if (regKey != null)
                {
                    int regValue = 0;
                    object regObj = null;

                    regObj = regKey.GetValue(REG_ENABLE_CUSTOMIZED_PROFILE);

                    if (regObj != null)
                    {
                        if (int.TryParse(regObj.ToString(), out regValue))
                        {
                            // Example: a stored 2 gives true, a stored 0 or -1 gives false, and
                            // text that is not an integer leaves the flag unchanged.
                            graphSettings.EnableCustomizedProfile = (regValue >= 1);
                        }
                    }

                    regValue = 0;
                    regObj = null;

                    regObj = regKey.GetValue(REG_KEEP_ASPECT_RATIO);

                    if (regObj != null)
                    {
                        if (int.TryParse(regObj.ToString(), out regValue))
                        {
                            graphSettings.KeepAspectRatio = (regValue >= 1);
                        }
                    }
                }
            }

            return graphSettings;
        }

        /// <summary>
        /// Writes both flags to the same key, creating the key if needed. A null argument does
        /// nothing. Writing under HKEY_LOCAL_MACHINE can throw when the process lacks rights, and
        /// nothing here catches that.
        /// </summary>
        public static void SaveGraphSettings(ConversionGraphSettings graphSettings)
        {
            if (graphSettings == null)
            {
                return;
            }

            using (RegistryKey regKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\\ElvaRia\\ElvaRia Home"))
            {
                if (regKey != null)
                {
                    int expectedValue = 0;
                    int actualValue = 0;
                    object registryValue = null;

                    if (graphSettings.EnableCustomizedProfile)
                    {
                        expectedValue = 1;
                    }
                    else
                    {
                        expectedValue = 0;
                    }

                    // Like KeepAR below, this value is created or replaced when it is missing or
                    // unparsable.
                    registryValue = regKey.GetValue(REG_ENABLE_CUSTOMIZED_PROFILE);
                    if (registryValue != null && int.TryParse(registryValue.ToString(), out actualValue))
                    {
                        // Only truthiness is compared: a stored 3 and a wanted 1 count as equal,
                        // so nothing is written and the 3 stays.
                        if (actualValue <= 0 && expectedValue > 0)
                        {
                            regKey.SetValue(REG_ENABLE_CUSTOMIZED_PROFILE, expectedValue);
                        }
                        else if (actualValue > 0 && expectedValue <= 0)
                        {
                            regKey.SetValue(REG_ENABLE_CUSTOMIZED_PROFILE, expectedValue);
                        }
                    }
                    else
                    {
                        regKey.SetValue(REG_ENABLE_CUSTOMIZED_PROFILE, expectedValue);
                    }

                    expectedValue = 0;
                    if (graphSettings.KeepAspectRatio)
                    {
                        expectedValue = 1;
                    }
                    else
                    {
                        expectedValue = 0;
                    }

                    actualValue = 0;
                    registryValue = regKey.GetValue(REG_KEEP_ASPECT_RATIO);

                    if (registryValue != null && int.TryParse(registryValue.ToString(), out actualValue))
                    {
                        if (actualValue > 0 && expectedValue <= 0)
                        {
                            // EnableCustomizedProfile is written as an integer, but KeepAR is
                            // written as the string "1" or "0". GetGraphSettings parses either
                            // form through ToString.
                            regKey.SetValue(REG_KEEP_ASPECT_RATIO, expectedValue.ToString());
                        }
                        else if (actualValue <= 0 && expectedValue > 0)
                        {
                            regKey.SetValue(REG_KEEP_ASPECT_RATIO, expectedValue.ToString());
                        }
                    }
                    else
                    {
                        regKey.SetValue(REG_KEEP_ASPECT_RATIO, expectedValue.ToString());
                    }
                }
            }
        }

        #region Non-Public Methods

        /// <summary>
        /// Creates the profile directory if needed and writes each built-in profile from resources
        /// to its file name there, matching each dictionary key against the three ratio constants.
        /// With overwritten false, only missing files are written. defaultProfileList must already
        /// be filled by LoadDefaultProfileList, because the loop throws on null.
        /// </summary>
        [Obsolete("H264 conversion uses predefined conversion profile.", true)]
        private static void RestoreDefaultProfile(bool overwritten)
        {
            string filePath = null;

            if (!Directory.Exists(DefaultProfileDirPath))
            {
                Directory.CreateDirectory(DefaultProfileDirPath);
            }

            foreach (KeyValuePair<double, string> kvpProfile in defaultProfileList)
            {
                filePath = null;

                // The exact double comparison holds because the dictionary keys were added from
                // these same constants.
                if (ASPECT_RATIO_14_9 == kvpProfile.Key)
                {
                    filePath = Path.Combine(DefaultProfileDirPath, kvpProfile.Value);
                    if (overwritten || !File.Exists(filePath))
                    {
                        CvFileController.WriteContentToFile(filePath, ConversionResources.cbr128_14_9);
                    }
                }
                else if (ASPECT_RATIO_NORMAL == kvpProfile.Key)
                {
                    filePath = Path.Combine(DefaultProfileDirPath, kvpProfile.Value);
                    if (overwritten || !File.Exists(filePath))
                    {
                        CvFileController.WriteContentToFile(filePath, ConversionResources.cbr128);
                    }
                }
                else if (ASPECT_RATIO_WIDE == kvpProfile.Key)
                {
                    filePath = Path.Combine(DefaultProfileDirPath, kvpProfile.Value);
                    if (overwritten || !File.Exists(filePath))
                    {
                        CvFileController.WriteContentToFile(filePath, ConversionResources.cbr128_wide);
                    }
                }
            }
        }

        /// <summary>
        /// Returns the built-in ratio nearest to the input by absolute difference. Because the
        /// comparison is strict, a tie goes to the earlier entry in enumeration order. Inputs of 0
        /// or less come back unchanged. Example: 1.5 is about 0.056 from 14/9, 0.167 from 4/3 and
        /// 0.278 from 16/9, so 14/9 is returned.
        /// </summary>
        private static double GetClosestAspectRatio(double actualAspectRatio)
        {
            double closestAspectRatio = actualAspectRatio;

            if (actualAspectRatio > 0)
            {
                double diffAspectRatio = double.MaxValue;
                double calculatedDiff = 0.0;

                foreach (KeyValuePair<double, string> kvp in defaultProfileList)
                {
                    calculatedDiff = Math.Abs(kvp.Key - actualAspectRatio);

                    if (calculatedDiff < diffAspectRatio)
                    {
                        diffAspectRatio = calculatedDiff;
                        closestAspectRatio = kvp.Key;
                    }
                }
            }

            return closestAspectRatio;
        }

        /// <summary>
        /// Returns the built-in file name for an exact ratio, and the 4:3 name, cbr128.prx, for any
        /// other value.
        /// </summary>
        private static string GetDefaultProfileNameByAspectRatio(double aspectRatio)
        {
            string profileName = null;

            if (defaultProfileList.ContainsKey(aspectRatio))
            {
                profileName = defaultProfileList[aspectRatio];
            }
            else
            {
                profileName = defaultProfileList[ASPECT_RATIO_NORMAL];
            }

            return profileName;
        }

        /// <summary>
        /// Returns the XML-configured path for an exact ratio, or null when none is loaded for that
        /// ratio.
        /// </summary>
        private static string GetXmlProfileNameByAspectRatio(double aspectRatio)
        {
            string profileName = null;

            if (xmlProfileList.ContainsKey(aspectRatio))
            {
                profileName = xmlProfileList[aspectRatio];
            }

            return profileName;
        }

        /// <summary>
        /// Parses "W:H" into W/H; for example "16:9" gives about 1.778 and "4:3" about 1.333. An
        /// empty string, a part count other than two, or a part that is unparsable or not positive
        /// gives 0, which callers treat as no ratio.
        /// </summary>
        private static double ParseAspectRatio(string aspectRatioString)
        {
            double calculatedAR = 0.0;

            if (string.IsNullOrEmpty(aspectRatioString))
            {
                return calculatedAR;
            }

            string[] splitedStrings = aspectRatioString.Split(new char[] { ':' });

            if (splitedStrings.Length == 2)
            {
                double length = 0, height = 0;

                double.TryParse(splitedStrings[0], out length);
                double.TryParse(splitedStrings[1], out height);

                if (length > 0 && height > 0)
                {
                    calculatedAR = length / height;
                }
            }

            return calculatedAR;
        }

        /// <summary>
        /// Rebuilds the three built-in ratio-to-file entries. It also maps each ProfileType value
        /// to its lower-case name, such as Home to home, which LoadXmlProfileList compares with the
        /// Type element.
        /// </summary>
        [Obsolete("H264 conversion uses predefined conversion profile.", true)]
        private static void LoadDefaultProfileList()
        {
            defaultProfileList = new Dictionary<double, string>();

            defaultProfileList.Add(ASPECT_RATIO_14_9, "cbr128_14_9.prx");
            defaultProfileList.Add(ASPECT_RATIO_NORMAL, "cbr128.prx");
            defaultProfileList.Add(ASPECT_RATIO_WIDE, "cbr128_wide.prx");

            profileTypeNameList = new Dictionary<ProfileType, string>();

            foreach (int s in Enum.GetValues(typeof(ProfileType)))
            {
                profileTypeNameList.Add((ProfileType)s, Enum.GetName(typeof(ProfileType), s).ToLower());
            }
        }

        /// <summary>
        /// Clears and refills the ratio-to-path list from the configuration file. An element is
        /// kept only if it has a positive AspectRatio, a Type equal to the requested type's name
        /// ignoring case, and a non-empty FilePath. When two entries share a ratio, the first in
        /// document order wins. A missing file leaves the list empty. profileTypeNameList must
        /// already be built.
        /// </summary>
        [Obsolete("H264 conversion uses predefined conversion profile.", true)]
        private static void LoadXmlProfileList(ProfileType profileType)
        {
            if (xmlProfileList == null)
            {
                xmlProfileList = new Dictionary<double, string>();
            }
            else
            {
                xmlProfileList.Clear();
            }

            XmlDocument xmlDoc = null;
            XmlNamespaceManager xmlNsMgr = null;
            string prefix = null;

            LoadConfiguraXmlDocument(out xmlDoc, out xmlNsMgr, out prefix);

            if (xmlDoc == null)
            {
                return;
            }

            // With prefix cv this gives /cv:CvConfiguration/cv:ConversionProfile, which selects
            // the profile elements directly under the root.
            string xpath = string.Format("/{0}:{1}/{0}:ConversionProfile", prefix, ROOT_ELEMENT);

            foreach (XmlElement profileConfigurationElement in xmlDoc.SelectNodes(xpath, xmlNsMgr))
            {
                XmlElement fieldNode = null;
                string value = null;

                double ar = 0;

                fieldNode = (XmlElement)profileConfigurationElement.SelectSingleNode(string.Format("{0}:AspectRatio", prefix), xmlNsMgr);

                if (fieldNode == null)
                {
                    continue;
                }

                value = fieldNode.InnerText;
                ar = ParseAspectRatio(value);

                if (ar <= 0)
                {
                    continue;
                }

                fieldNode = (XmlElement)profileConfigurationElement.SelectSingleNode(string.Format("{0}:Type", prefix), xmlNsMgr);

                if (fieldNode == null)
                {
                    continue;
                }

                value = fieldNode.InnerText.ToLower();

                if (!profileTypeNameList.ContainsKey(profileType) || profileTypeNameList[profileType] != value)
                {
                    continue;
                }

                fieldNode = (XmlElement)profileConfigurationElement.SelectSingleNode(string.Format("{0}:FilePath", prefix), xmlNsMgr);

                if (fieldNode == null)
                {
                    continue;
                }

                value = fieldNode.InnerText;

                if (string.IsNullOrEmpty(value))
                {
                    continue;
                }

                if (!xmlProfileList.ContainsKey(ar))
                {
                    xmlProfileList.Add(ar, value);
                }
            }
        }

        /// <summary>
        /// Loads the configuration file with external resolution off. It maps the fixed prefix cv
        /// to whatever namespace the root element uses, so the XPath queries match either way. All
        /// three outputs stay null when the file is missing.
        /// </summary>
        [Obsolete("H264 conversion uses predefined conversion profile.", true)]
        private static void LoadConfiguraXmlDocument(out XmlDocument xmlDoc, out XmlNamespaceManager nsMgr, out string prefix)
        {
            xmlDoc = null;
            nsMgr = null;
            prefix = null;

            if (File.Exists(ProfileConfigureFilePath))
            {
                xmlDoc = new XmlDocument();

                using (XmlTextReader reader = new XmlTextReader(ProfileConfigureFilePath))
                {
                    reader.XmlResolver = null;
                    xmlDoc.Load(reader);
                }

                prefix = "cv";
                XmlElement root = xmlDoc.DocumentElement;
                nsMgr = new XmlNamespaceManager(xmlDoc.NameTable);
                nsMgr.AddNamespace(prefix, root.NamespaceURI);
            }
        }

        /// <summary>
        /// Ensures the configuration file's directory exists. When the file is missing or empty, it
        /// writes a file holding only an XML declaration and an empty CvConfiguration root in
        /// CONFIGURE_NAMESPACE. A non-empty file is left alone.
        /// </summary>
        [Obsolete("H264 conversion uses predefined conversion profile.", true)]
        private static void CreateConfigureXmlIfNotExists()
        {
            FileInfo fileInfo = new FileInfo(ProfileConfigureFilePath);
            DirectoryInfo diInfo = new DirectoryInfo(Path.GetDirectoryName(ProfileConfigureFilePath));

            if (!diInfo.Exists)
            {
                diInfo.Create();
            }

            if (!fileInfo.Exists || fileInfo.Length == 0)
            {
                XmlDocument xDoc = new XmlDocument();

                XmlDeclaration xdec = xDoc.CreateXmlDeclaration("1.0", "utf-8", "yes");
                xDoc.AppendChild(xdec);

                XmlElement cvConfiguration = xDoc.CreateElement(ROOT_ELEMENT, CONFIGURE_NAMESPACE);
                xDoc.AppendChild(cvConfiguration);

                xDoc.Save(ProfileConfigureFilePath);
            }
        }

        /// <summary>
        /// Reads the H264Encoder value and parses it as an enum name or number. A missing key or
        /// value, or text that Enum.Parse rejects, gives default(H264Encoder).
        /// </summary>
        private static H264Encoder GetH264EncoderSettings()
        {
            H264Encoder graphOption = default(H264Encoder);

            using (RegistryKey regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia Home", false))
            {
                if (regKey != null)
                {
                    object regObj = regKey.GetValue("H264Encoder");

                    if (regObj != null)
                    {
                        try
                        {
                            graphOption = (H264Encoder)Enum.Parse(typeof(H264Encoder), regObj.ToString());
                        }
                        catch
                        {
                        }
                    }
                }
            }

            return graphOption;
        }

        #endregion

        #region Non-Public Fields

        /// <summary>
        /// The three built-in ratios, used both as dictionary keys and in == comparisons; each is
        /// one fixed double value.
        /// </summary>
        private const double ASPECT_RATIO_14_9 = 14.0 / 9.0;

        private const double ASPECT_RATIO_NORMAL = 4.0 / 3.0;

        private const double ASPECT_RATIO_WIDE = 16.0 / 9.0;

        private const string CONFIGURE_NAMESPACE = @"http://tempuri.org/CvHomeData.xsd";

        private const string ROOT_ELEMENT = "CvConfiguration";

        private const string PROFILE_CONFIGURE_NAME = @"CvConversionProfile.xml";

        /// <summary>
        /// Registry value names under the ElvaRia Home key.
        /// </summary>
        private const string REG_KEEP_ASPECT_RATIO = @"KeepAR";

        private const string REG_ENABLE_CUSTOMIZED_PROFILE = @"EnableCustomizedProfile";

        /// <summary>
        /// Maps each built-in ratio to its file name. Only LoadDefaultProfileList fills it.
        /// </summary>
        private static Dictionary<double, string> defaultProfileList;

        /// <summary>
        /// Maps ratios to file paths read from the XML configuration; it is rebuilt on each
        /// LoadXmlProfileList call.
        /// </summary>
        private static Dictionary<double, string> xmlProfileList;

        private static Dictionary<ProfileType, string> profileTypeNameList;

        /// <summary>
        /// Null means not yet loaded; the properties read the setting or the registry only while
        /// these are null.
        /// </summary>
        private static bool? highQualityConversionEnabled;

        private static H264Encoder? h264EncoderOption;

        #endregion

        /// <summary>
        /// The lower-case names of these values are matched against the Type element in the XML
        /// configuration.
        /// </summary>
        public enum ProfileType
        {
            Wireless = 1,
            Home = 2,
            Encoding = 4,
        }
    }
}
