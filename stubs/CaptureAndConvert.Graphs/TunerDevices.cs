// Stand-in for DirectShow's enumeration of the machine's TV tuners: the tuners are the ones the DVR
// registry lists, a DeviceName value in each HKLM\SOFTWARE\ElvaRia\ElvaRia DVR\Source<n> key (n from 1).
using System.Collections.Generic;
using Microsoft.Win32;
using CaptureAndConvert.Utilities;

namespace CaptureAndConvert
{
    internal static class TunerDevices
    {
        public const string DEVICE_NAME = "DeviceName";

        /// <summary>Source1, Source2 ... up to the first key without a DeviceName.</summary>
        public static IList<CaptureDevice> Find()
        {
            var tuners = new List<CaptureDevice>();
            for (int id = 1; ; id++)
            {
                using (RegistryKey key = Registry.LocalMachine.OpenSubKey(RegistryEditor.DVR_KEY + @"\Source" + id))
                {
                    string name = key == null ? null : key.GetValue(DEVICE_NAME) as string;
                    if (string.IsNullOrEmpty(name))
                        return tuners;
                    tuners.Add(new CaptureDevice(name, id));
                }
            }
        }
    }
}
