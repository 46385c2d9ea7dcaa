/*
 * Reads typed values from DataRow columns, turning DBNull into default(T). It can also return
 * default(T) for a missing column instead of throwing.
 */
using System;
using System.Data;
using System.Linq;

namespace ElvaRia.Upload.Components
{
	public static class DataRowExtension
	{

		public static T GetValue<T>(this DataRow row, string columnName, bool checkField = false)
		{
			T val = default(T);
			if (checkField)
			{
				if (row.Table.Columns.Contains(columnName))
				{
					val = GetRowColumnValue<T>(row, columnName);
				}
			}
			else
			{
				val = GetRowColumnValue<T>(row, columnName);
			}
			return val;
		}

		private static T GetRowColumnValue<T>(DataRow row, string columnName)
		{
			T val = default(T);
			// The cast unboxes, so T must match the stored type exactly. For example, an Int32
			// cell read as long throws InvalidCastException.
			var rawVal = row[columnName];
			if (!(rawVal is DBNull))
			{
				val = (T)rawVal;
			}
			return val;
		}
	}
}
