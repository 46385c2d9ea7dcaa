using System;
using Microsoft.Win32;

namespace CaptureAndConvert.Utilities
{
    /// <summary>
    /// Reads and writes the DVR settings under HKLM\SOFTWARE\ElvaRia\ElvaRia DVR (per tuner in its
    /// Source&lt;id&gt; subkey) and the library settings under HKLM\SOFTWARE\ElvaRia\ElvaRia Library.
    /// </summary>
    public class RegistryEditor
    {
        public const string DVR_KEY = @"SOFTWARE\ElvaRia\ElvaRia DVR";
        public const string LIBRARY_KEY = @"SOFTWARE\ElvaRia\ElvaRia Library";
        public const string REG_LIVE_STREAMING_PORT = "LiveStreamingPort";
        private const int LIVE_STREAMING_PORT_BASE = 8080;

        private static readonly RegistryEditor _instance = new RegistryEditor();
        private readonly object _sync = new object();

        private RegistryEditor() { }

        public static RegistryEditor Instance
        {
            get { return _instance; }
        }

        /// <summary>The application-level value, or null when it is not set.</summary>
        public string Read(string name)
        {
            return ReadValue(DVR_KEY, name);
        }

        /// <summary>The tuner-level value from the tuner's Source&lt;id&gt; subkey, or null.</summary>
        public string Read(int tunerId, string name)
        {
            return ReadValue(GetTunerKey(tunerId), name);
        }

        public void Write(string name, string value)
        {
            WriteValue(DVR_KEY, name, value);
        }

        public void Write(int tunerId, string name, string value)
        {
            WriteValue(GetTunerKey(tunerId), name, value);
        }

        public string ReadCVLibraryRegistryValue(string name)
        {
            return ReadValue(LIBRARY_KEY, name);
        }

        public void WriteCVLibraryRegistryValue(string name, string value)
        {
            WriteValue(LIBRARY_KEY, name, value);
        }

        /// <summary>Each tuner streams on its own port: 8080 plus the tuner id.</summary>
        public int ReadLiveStreamingPort_default(int tunerId)
        {
            return LIVE_STREAMING_PORT_BASE + tunerId;
        }

        /// <summary>The tuner's LiveStreamingPort value; defaultPort when it is missing or not a port number.</summary>
        public ushort ReadLiveStreamingPort(int tunerId, int defaultPort)
        {
            ushort port;
            string value = Read(tunerId, REG_LIVE_STREAMING_PORT);
            if (!String.IsNullOrEmpty(value) && UInt16.TryParse(value.Trim(), out port) && port > 0)
                return port;
            return (ushort)defaultPort;
        }

        private static string GetTunerKey(int tunerId)
        {
            return DVR_KEY + @"\Source" + tunerId.ToString();
        }

        private string ReadValue(string keyPath, string name)
        {
            lock (_sync)
            {
                using (RegistryKey key = Registry.LocalMachine.OpenSubKey(keyPath, false))
                {
                    if (key == null)
                        return null;
                    object value = key.GetValue(name);
                    return value == null ? null : value.ToString();
                }
            }
        }

        private void WriteValue(string keyPath, string name, string value)
        {
            if (name == null || value == null)
                throw new ApplicationException(String.Format("Invalid key-value pair is detected when writing a value into {0}.", keyPath));
            lock (_sync)
            {
                using (RegistryKey key = Registry.LocalMachine.CreateSubKey(keyPath))
                {
                    key.SetValue(name, value);
                }
            }
        }
    }
}
