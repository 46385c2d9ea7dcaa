using System;
using System.ComponentModel;
using System.Management;

namespace ElvaRia.Components.WMI
{
    /// <summary>
    /// Wraps the first Win32_Processor instance the management service returns, for the
    /// properties the machine code reads.
    /// </summary>
    public class Win32_Processor : Component
    {
        //constructor
        private Win32_Processor()
        {
            foreach (ManagementObject obj in new ManagementClass(CreatedClassName).GetInstances()) { theObj = obj; break; }
        }
        public string UniqueId => (string)theObj["UniqueId"];
        public string ProcessorId => (string)theObj["ProcessorId"];
        public string Name => (string)theObj["Name"];
        public string Manufacturer => (string)theObj["Manufacturer"];
        public uint MaxClockSpeed => (uint)theObj["MaxClockSpeed"];
        //member variables
        private static string CreatedClassName = "Win32_Processor";
        private System.Management.ManagementObject theObj;
        /// <summary>
        /// Each call queries the service again.
        /// </summary>
        public static Win32_Processor GetFirstProcessor()
        {
            return new Win32_Processor();
        }

    }
}
