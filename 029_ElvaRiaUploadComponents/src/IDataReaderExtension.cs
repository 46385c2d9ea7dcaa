/*
 * Reads typed values from an IDataReader by column index or name, turning DBNull into default(T).
 * GetValue unboxes with a direct cast, so T must match the stored type exactly. GetGuidValue is
 * more lenient and accepts native Guid values or text.
 */
using System;
using System.Data;

namespace ElvaRia.Upload.Components
{
    public static class IDataReaderExtension
    {
        public static T GetValue<T>(this IDataReader reader, int index)
        {
            var val = reader[index];
            if (val is DBNull)
            {
                return default(T);
            }
            else
            {
                return (T)val;
            }
        }

        public static T GetValue<T>(this IDataReader reader, string name)
        {
            var val = reader[name];
            if (val is DBNull)
            {
                return default(T);
            }
            else
            {
                return (T)val;
            }
        }

        /// <summary>
        /// DBNull, null, empty text, or text that does not parse all give null. A stored Guid is
        /// returned as is. Any other value is parsed from ToString(), so "abc" gives null and a
        /// hyphenated GUID string gives its Guid.
        /// </summary>
        public static Guid? GetGuidValue(this IDataReader reader, int index)
        {
            var val = reader[index];
            if (val is DBNull)
            {
            }
            else if (val is Guid)
            {
                return (Guid)val;
            }
            else if (val != null)
            {
                string str = val.ToString();
                try
                {
                    if (!String.IsNullOrEmpty(str))
                    {
                        try
                        {
                            return new Guid(str);
                        }
                        catch { }
                    }
                }
                catch { }
            }

            return null;
        }

    }
}
