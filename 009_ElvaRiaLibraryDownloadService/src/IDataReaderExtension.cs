/*
 * Reads one column of a data reader by position and casts it to T, returning default(T) when the
 * column holds DBNull.
 */
using System;

using System.Data;

namespace ElvaRia.Library.DownloadService
{
    public static class IDataReaderExtension
    {
        public static T GetValue<T>(this IDataReader reader, int index)
        {
            object value = reader[index];
            if (value is DBNull)
                return default(T);
            return (T)value;
        }
    }
}
