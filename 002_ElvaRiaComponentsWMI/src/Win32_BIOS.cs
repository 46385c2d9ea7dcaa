/*
 * Reads the BIOS details that Windows reports through WMI and exposes them as typed, read-only
 * properties. CreateInstance calls the private constructor, which queries the Win32_BIOS class and
 * keeps only the first instance returned. Every getter then reads one named property from that
 * stored object and casts it to the declared type. Each read goes back to the stored
 * ManagementObject, so no values are cached in this class. The two date properties convert WMI
 * date strings and return DateTime.MinValue when conversion fails.
 */
using System;
using System.Management;
using System.ComponentModel;


namespace ElvaRia.Components.WMI 
{

    // Class representing: Win32_BIOS
    public class Win32_BIOS : System.ComponentModel.Component 
    {
	
        // Attributes
        private static string createdClassName = "Win32_BIOS";
        /// <summary>
        /// Holds the first Win32_BIOS instance found. It stays null if the query returns no
        /// instances, and then every getter throws NullReferenceException.
        /// </summary>
        private System.Management.ManagementObject theObj;


        // Constructor
        private Win32_BIOS()
        {
            // Built from the class name alone, so it uses the default local WMI scope.
            ManagementClass mc = new ManagementClass(createdClassName);
            // The break after the first assignment keeps only one instance. Which one comes first
            // depends on the order in which WMI enumerates them.
            foreach (ManagementObject mo in mc.GetInstances())
            {
                theObj = mo;
                break;
            }
        }

        // Properties
        public ushort[] BiosCharacteristics
        {
            get
            {
                // Array getters cast the indexer result directly, so a property with no value
                // comes back as null rather than as an empty array.
                return ((ushort[])(theObj["BiosCharacteristics"]));
            }
        }

        public string[] BIOSVersion
        {
            get
            {
                return ((string[])(theObj["BIOSVersion"]));
            }
        }

        public string BuildNumber
        {
            get
            {
                return ((string)(theObj["BuildNumber"]));
            }
        }

        public string Caption
        {
            get
            {
                return ((string)(theObj["Caption"]));
            }
        }

        public string CodeSet
        {
            get
            {
                return ((string)(theObj["CodeSet"]));
            }
        }

        public string CurrentLanguage
        {
            get
            {
                return ((string)(theObj["CurrentLanguage"]));
            }
        }

        public string Description
        {
            get
            {
                return ((string)(theObj["Description"]));
            }
        }

        public string IdentificationCode
        {
            get
            {
                return ((string)(theObj["IdentificationCode"]));
            }
        }

        public ushort InstallableLanguages
        {
            get
            {
                // A property with no value makes the indexer yield null. Unboxing null to ushort
                // then throws NullReferenceException, whereas the string getters simply return
                // null.
                return ((ushort)(theObj["InstallableLanguages"]));
            }
        }

        public System.DateTime InstallDate
        {
            get
            {
                try
                {
                    // ManagementDateTimeConverter parses the WMI date format. A null or malformed
                    // value throws here, and the catch turns that into the fallback.
                    return ManagementDateTimeConverter.ToDateTime((string)(theObj["InstallDate"]));
                }
                catch
                {
                    // DateTime.MinValue serves as the "no date" marker. Callers cannot tell a
                    // missing date from one that failed to parse.
                    return DateTime.MinValue;
                }
            }
        }

        public string LanguageEdition
        {
            get
            {
                return ((string)(theObj["LanguageEdition"]));
            }
        }

        public string[] ListOfLanguages
        {
            get
            {
                return ((string[])(theObj["ListOfLanguages"]));
            }
        }

        public string Manufacturer
        {
            get
            {
                return ((string)(theObj["Manufacturer"]));
            }
        }

        public string Name
        {
            get
            {
                return ((string)(theObj["Name"]));
            }
        }

        public string OtherTargetOS
        {
            get
            {
                return ((string)(theObj["OtherTargetOS"]));
            }
        }

        public bool PrimaryBIOS
        {
            get
            {
                // Like the ushort getters, this unboxing cast throws if WMI supplies no value for
                // the property.
                return ((bool)(theObj["PrimaryBIOS"]));
            }
        }

        public System.DateTime ReleaseDate
        {
            get
            {
                try
                {
                    // This uses the same conversion and MinValue fallback as InstallDate.
                    return ManagementDateTimeConverter.ToDateTime((string)(theObj["ReleaseDate"]));
                }
                catch
                {
                    return DateTime.MinValue;
                }
            }
        }

        public string SerialNumber
        {
            get
            {
                return ((string)(theObj["SerialNumber"]));
            }
        }

        public string SMBIOSBIOSVersion
        {
            get
            {
                return ((string)(theObj["SMBIOSBIOSVersion"]));
            }
        }

        public ushort SMBIOSMajorVersion
        {
            get
            {
                // The major and minor SMBIOS numbers are separate properties. Callers combine them
                // themselves, for example major 2 and minor 7 give "2.7".
                return ((ushort)(theObj["SMBIOSMajorVersion"]));
            }
        }

        public ushort SMBIOSMinorVersion
        {
            get
            {
                return ((ushort)(theObj["SMBIOSMinorVersion"]));
            }
        }

        public bool SMBIOSPresent
        {
            get
            {
                return ((bool)(theObj["SMBIOSPresent"]));
            }
        }

        public string SoftwareElementID
        {
            get
            {
                return ((string)(theObj["SoftwareElementID"]));
            }
        }

        public ushort SoftwareElementState
        {
            get
            {
                return ((ushort)(theObj["SoftwareElementState"]));
            }
        }

        public string Status
        {
            get
            {
                return ((string)(theObj["Status"]));
            }
        }

        public ushort TargetOperatingSystem
        {
            get
            {
                return ((ushort)(theObj["TargetOperatingSystem"]));
            }
        }

        public string Version
        {
            get
            {
                return ((string)(theObj["Version"]));
            }
        }


        /// <summary>
        /// This is the only way to obtain an instance, because the constructor is private. Each
        /// call runs a fresh WMI query and returns an independent object.
        /// </summary>
        public static Win32_BIOS CreateInstance()
        {
            return new Win32_BIOS();
        }

    }
}
