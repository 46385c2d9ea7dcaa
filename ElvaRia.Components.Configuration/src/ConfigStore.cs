using System;
using System.Globalization;
using System.Runtime.CompilerServices;
using Microsoft.Win32;

[assembly: InternalsVisibleTo("ElvaRia.Components.ProfileManager")]

namespace ElvaRia.Components.Configuration
{
    /// <summary>
    /// The product's configuration store: one registry key per section under
    /// HKLM\SOFTWARE\ElvaRia\Configuration. Flags and numbers are DWORD values, texts REG_SZ.
    /// An absent value reads as false, 0 or "".
    /// </summary>
    internal static class ConfigStore
    {
        internal const string RootKey = @"SOFTWARE\ElvaRia\Configuration\";

        internal static object GetValue(string section, string name)
        {
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(RootKey + section))
            {
                return key == null ? null : key.GetValue(name);
            }
        }

        internal static void SetValue(string section, string name, object value, RegistryValueKind kind)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(RootKey + section))
            {
                key.SetValue(name, value, kind);
            }
        }

        internal static string GetString(string section, string name)
        {
            object value = GetValue(section, name);
            return value == null ? "" : Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        internal static void SetString(string section, string name, string value)
        {
            SetValue(section, name, value ?? "", RegistryValueKind.String);
        }

        internal static int GetInt(string section, string name)
        {
            object value = GetValue(section, name);
            if (value is int)
                return (int)value;
            int result;
            return value != null && int.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, out result) ? result : 0;
        }

        internal static void SetInt(string section, string name, int value)
        {
            SetValue(section, name, value, RegistryValueKind.DWord);
        }

        internal static bool GetBool(string section, string name)
        {
            object value = GetValue(section, name);
            bool flag;
            if (value is string && bool.TryParse((string)value, out flag))
                return flag;
            return GetInt(section, name) != 0;
        }

        internal static void SetBool(string section, string name, bool value)
        {
            SetInt(section, name, value ? 1 : 0);
        }
    }
}
