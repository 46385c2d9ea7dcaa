/*
 * Wraps the first instance of the WMI class Win32_BaseBoard as a Component whose read-only
 * properties each look up one named WMI property on the held ManagementObject. Callers get an
 * instance only through CreateInstance, which runs the private constructor. That constructor
 * queries WMI once, and no later call refreshes or replaces the held object.
 */
using System;
using System.ComponentModel;
using System.Management;

namespace ElvaRia.Components.WMI
{
    public class Win32_BaseBoard : Component
    {
        //constructor
        private Win32_BaseBoard()
        {
            // Enumerates every instance, keeps the first and breaks; if the class returns no
            // instances, theObj stays null and every property read afterwards throws
            // NullReferenceException.
            foreach (ManagementObject obj in new ManagementClass(CreatedClassName).GetInstances()) { theObj = obj; break; }
        }
        public string Caption => (string)theObj["Caption"];
        public string[] ConfigOptions => (string[])theObj["ConfigOptions"];
        public string CreationClassName => (string)theObj["CreationClassName"];
        /// <summary>
        /// Value-type getters unbox directly, so a null WMI value throws NullReferenceException and
        /// a value boxed as anything other than float throws InvalidCastException; string casts
        /// pass null through.
        /// </summary>
        public float Depth => (float)theObj["Depth"];
        public string Description => (string)theObj["Description"];
        public float Height => (float)theObj["Height"];
        public bool HostingBoard => (bool)theObj["HostingBoard"];
        public bool HotSwappable => (bool)theObj["HotSwappable"];
        /// <summary>
        /// Parses the DMTF datetime string; any failure, including a missing value, is caught and
        /// returned as DateTime.MinValue.
        /// </summary>
        public DateTime InstallDate { get { try { return ManagementDateTimeConverter.ToDateTime((string)theObj["InstallDate"]); } catch { return DateTime.MinValue; } } }
        public string Manufacturer => (string)theObj["Manufacturer"];
        public string Model => (string)theObj["Model"];
        public string Name => (string)theObj["Name"];
        public string OtherIdentifyingInfo => (string)theObj["OtherIdentifyingInfo"];
        public string PartNumber => (string)theObj["PartNumber"];
        public bool PoweredOn => (bool)theObj["PoweredOn"];
        public string Product => (string)theObj["Product"];
        public bool Removable => (bool)theObj["Removable"];
        public bool Replaceable => (bool)theObj["Replaceable"];
        public string RequirementsDescription => (string)theObj["RequirementsDescription"];
        public bool RequiresDaughterBoard => (bool)theObj["RequiresDaughterBoard"];
        public string SerialNumber => (string)theObj["SerialNumber"];
        public string SKU => (string)theObj["SKU"];
        public string SlotLayout => (string)theObj["SlotLayout"];
        public bool SpecialRequirements => (bool)theObj["SpecialRequirements"];
        public string Status => (string)theObj["Status"];
        public string Tag => (string)theObj["Tag"];
        public string Version => (string)theObj["Version"];
        public float Weight => (float)theObj["Weight"];
        public float Width => (float)theObj["Width"];
        //member variables
        private static string CreatedClassName = "Win32_BaseBoard";
        private System.Management.ManagementObject theObj;
        public static Win32_BaseBoard CreateInstance()
        {
            return new Win32_BaseBoard();
        }

    }
}
