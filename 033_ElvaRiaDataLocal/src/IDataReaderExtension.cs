/*
 * Typed reads from an IDataReader by column index or name, which turn DBNull into default(T) or
 * null.
 */
namespace ElvaRia.Data.Local
{
    using System;
    using System.Data;

    internal static class IDataReaderExtension
    {
        public static T GetValue<T>(this IDataReader reader, int index)
        {
            var obj = reader[index];
            if (obj is DBNull)
                return default(T);
            else
                return (T)obj;
        }

        public static T GetValue<T>(this IDataReader reader, string name)
        {
            var obj = reader[name];
            if (obj is DBNull)
                return default(T);
            else
                return (T)obj;
        }

        public static Guid? GetGuidValue(this IDataReader reader, int index)
        {
            var obj = reader[index];
            if (obj is DBNull)
                return null;
            if (obj is Guid)
                return (Guid)obj;

            // Values that are not Guids are parsed from their string form. Empty, null or
            // unparsable text gives null instead of throwing; for example, "abc" gives null.
            string value = null;
            if (obj != null)
                value = obj.ToString();

            try
            {
                if (!string.IsNullOrEmpty(value))
                {
                    Guid guid;
                    try
                    {
                        guid = new Guid(value);
                        return guid;
                    }
                    catch
                    {
                    }
                }
            }
            catch { }

            return null;
        }
    }
}
