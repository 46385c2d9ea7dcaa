using System;
using System.Collections;
using System.Management;

namespace CaptureAndConvert.Utilities
{
    /// <summary>
    /// Checks one part of the machine against what the DVR needs. QueryForProperties reads the
    /// machine; CheckDVRSystemRequirements returns an ArrayList of problem strings (empty when met).
    /// </summary>
    public abstract class DVRSystemDetector
    {
        protected DVRSystemDetector()
        {
            ShowLogMsg = true;
        }

        /// <summary>Whether the detector writes what it found to the Logger.</summary>
        public bool ShowLogMsg { get; set; }

        public virtual void QueryForProperties() { }

        public virtual object CheckDVRSystemRequirements()
        {
            return new ArrayList();
        }

        protected void LogMsg(string msg)
        {
            if (ShowLogMsg)
                Logger.Log(msg);
        }

        /// <summary>First value of the property over the WMI class's instances; null when WMI cannot answer.</summary>
        protected string QueryWmi(string wmiClass, string property)
        {
            try
            {
                using (ManagementObjectSearcher searcher = new ManagementObjectSearcher(String.Format("SELECT {0} FROM {1}", property, wmiClass)))
                {
                    foreach (ManagementBaseObject mo in searcher.Get())
                    {
                        object value = mo[property];
                        if (value != null)
                            return value.ToString();
                    }
                }
            }
            catch (Exception ex)
            {
                LogMsg(String.Format("{0} query failed: {1}", wmiClass, ex.Message));
            }
            return null;
        }
    }

    /// <summary>Finds the processor (WMI Win32_Processor).</summary>
    public class ProcessorDetector : DVRSystemDetector
    {
        public string ProcessorName { get; private set; }

        public override void QueryForProperties()
        {
            ProcessorName = QueryWmi("Win32_Processor", "Name");
            LogMsg("Processor: " + (ProcessorName ?? "not detected"));
        }

        public override object CheckDVRSystemRequirements()
        {
            ArrayList problems = new ArrayList();
            if (String.IsNullOrEmpty(ProcessorName))
                problems.Add("Processor: the processor could not be detected.");
            return problems;
        }
    }

    /// <summary>Finds the video adapter (WMI Win32_VideoController).</summary>
    public class VideoAdapterDetector : DVRSystemDetector
    {
        public string VideoAdapterName { get; private set; }

        public override void QueryForProperties()
        {
            VideoAdapterName = QueryWmi("Win32_VideoController", "Name");
            LogMsg("Video adapter: " + (VideoAdapterName ?? "not detected"));
        }

        public override object CheckDVRSystemRequirements()
        {
            ArrayList problems = new ArrayList();
            if (String.IsNullOrEmpty(VideoAdapterName))
                problems.Add("Video adapter: the video adapter could not be detected.");
            return problems;
        }
    }

    public class ProcessorDetectorFactory
    {
        public DVRSystemDetector CreateDVRSystemDetector()
        {
            return new ProcessorDetector();
        }
    }

    public class VideoAdapterDetectorFactory
    {
        public DVRSystemDetector CreateDVRSystemDetector()
        {
            return new VideoAdapterDetector();
        }
    }

    /// <summary>
    /// Tells the Windows version and service pack from Environment.OSVersion. Any other system
    /// (or a Windows version it does not know) is an unknown Windows version.
    /// </summary>
    public class OperatingSystemDetector : DVRSystemDetector
    {
        public bool IsWindows2000 { get; private set; }
        public bool IsWindowsXP { get; private set; }
        public bool IsWindowsXPMCE { get; private set; }
        public bool IsWindowsServer2003 { get; private set; }
        public bool IsWindowsServer2003R2 { get; private set; }
        public bool IsWindowsServer2008 { get; private set; }
        public bool IsWindowsVista { get; private set; }
        public bool IsUnknownWindowsVersion { get; private set; }
        public int ServicePackMajorNumber { get; private set; }

        public override void QueryForProperties()
        {
            OperatingSystem os = Environment.OSVersion;
            bool isServer = IsServerEdition();
            IsWindows2000 = IsWindowsXP = IsWindowsXPMCE = IsWindowsServer2003 = IsWindowsServer2003R2 = IsWindowsServer2008 = IsWindowsVista = false;
            IsUnknownWindowsVersion = false;
            ServicePackMajorNumber = ParseServicePack(os.ServicePack);

            if (os.Platform != PlatformID.Win32NT)
            {
                IsUnknownWindowsVersion = true;
            }
            else if (os.Version.Major == 5 && os.Version.Minor == 0)
            {
                IsWindows2000 = true;
            }
            else if (os.Version.Major == 5 && os.Version.Minor == 1)
            {
                IsWindowsXP = true;
                IsWindowsXPMCE = ProductName().Contains("Media Center");
            }
            else if (os.Version.Major == 5 && os.Version.Minor == 2)
            {
                IsWindowsServer2003 = true;
                IsWindowsServer2003R2 = ProductName().Contains("R2");
            }
            else if (os.Version.Major == 6 && os.Version.Minor == 0)
            {
                if (isServer) IsWindowsServer2008 = true; else IsWindowsVista = true;
            }
            else if (os.Version.Major < 6)
            {
                IsUnknownWindowsVersion = true;
            }
            LogMsg(String.Format("Operating system: {0} (unknown Windows version: {1})", os.VersionString, IsUnknownWindowsVersion));
        }

        private static int ParseServicePack(string servicePack)
        {
            if (String.IsNullOrEmpty(servicePack))
                return 0;
            string digits = String.Empty;
            foreach (char c in servicePack)
            {
                if (Char.IsDigit(c)) digits += c;
                else if (digits.Length > 0) break;
            }
            int number;
            return Int32.TryParse(digits, out number) ? number : 0;
        }

        /// <summary>The Windows product name, e.g. "Microsoft Windows XP Media Center Edition".</summary>
        private static string ProductName()
        {
            try
            {
                using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion"))
                {
                    object value = key == null ? null : key.GetValue("ProductName");
                    return value == null ? String.Empty : value.ToString();
                }
            }
            catch (Exception) { return String.Empty; }
        }

        /// <summary>ProductType WinNT is a workstation; ServerNT and LanmanNT are servers.</summary>
        private static bool IsServerEdition()
        {
            try
            {
                using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Control\ProductOptions"))
                {
                    object value = key == null ? null : key.GetValue("ProductType");
                    return value != null && !String.Equals(value.ToString(), "WinNT", StringComparison.OrdinalIgnoreCase);
                }
            }
            catch (Exception) { return false; }
        }
    }
}
