/*
 * Adds helpers that read a column value or a scalar result and substitute a default for database
 * nulls.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace ElvaRia.License
{
    public static class DataReaderExtension
    {
        public static T GetValueOrDefault<T>(this IDataReader reader, string fieldName, T defaultValue = default(T))
        {
            var index = reader.GetOrdinal(fieldName);
            object value = reader.GetValue(index);
            if (value is DBNull) return defaultValue;

            // The cast unboxes, so T must match the column's runtime type exactly; an int column
            // read as long throws InvalidCastException.
            return (T)value;
        }

        public static T ExecuteScalarOrDefault<T>(this IDbCommand command, T defaultValue)
        {
            var value = command.ExecuteScalar();
            // null covers a query that returns no rows, and DBNull covers a first cell holding SQL
            // NULL.
            if (value is DBNull || value == null) return defaultValue;
            return (T)value;
        }
    }
}
