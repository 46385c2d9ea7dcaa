/*
 * Reads registry values through RegistryKey.GetValue. A missing value gives default(T) or 0, and
 * GetValue<T> casts the stored object directly.
 */
using Microsoft.Win32;
using System;


namespace ElvaRia.Upload.Components
{
    public static class RegistryKeyExtension
    {

        public static T GetValue<T>(this RegistryKey key, string name)
        {
            var val = key.GetValue(name);
            if (val == null)
            {
                return default(T);
            }
            else
            {
                return (T)val;
            }
        }

        public static Int32 GetIntValue(this RegistryKey key, string name)
        {
            var val = key.GetValue(name);
            if (val == null)
            {
                return 0;
            }
            else
            {
				// The value's text is parsed. A DWORD 5 gives 5, while text such as "abc" leaves
				// TryParse's output at 0.
				var intValue = 0;
				Int32.TryParse(val.ToString(), out intValue);
                return intValue;
            }
        }
    }
}
