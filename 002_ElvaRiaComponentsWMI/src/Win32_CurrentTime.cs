/*
 * Reads the local clock's date and time fields through WMI. The object is bound to the single
 * local-time instance, and each property fetches one field by name and unboxes it as uint.
 */
using System;
using System.ComponentModel;
using System.Management;

namespace ElvaRia.Components.WMI
{
	public class Win32_CurrentTime : System.ComponentModel.Component
	{
		private Win32_CurrentTime()
		{
			theObj = new ManagementObject(Win32_CurrentTime.CreatedClassPath);
		}
		/// <summary>
		/// The "=@" key names the singleton instance of the class, so no key property is needed.
		/// </summary>
		private static string CreatedClassPath = "Win32_LocalTime=@";
		/// <summary>
		/// The constructor is private, so this factory is the only way to get an instance.
		/// </summary>
		public static Win32_CurrentTime CreateInstance()
		{
			return new Win32_CurrentTime();
		}
		private ManagementObject theObj;
		public uint Day
		{
			get
			{
				// The unboxing cast throws if the field is null or not a uint, and every property
				// shares this.
				return (uint)theObj["Day"];
			}
		}
		public uint DayOfWeek
		{
			get
			{
				return (uint)theObj["DayOfWeek"];
			}
		}
		public uint Hour
		{
			get
			{
				return (uint)theObj["Hour"];
			}
		}
		public uint Milliseconds
		{
			get
			{
				return (uint)theObj["Milliseconds"];
			}
		}
		public uint Minute
		{
			get
			{
				return (uint)theObj["Minute"];
			}
		}
		public uint Month
		{
			get
			{
				return (uint)theObj["Month"];
			}
		}
		public uint Quarter
		{
			get
			{
				return (uint)theObj["Quarter"];
			}
		}
		public uint Second
		{
			get
			{
				return (uint)theObj["Second"];
			}
		}
		public uint WeekInMonth
		{
			get
			{
				return (uint)theObj["WeekInMonth"];
			}
		}
		public uint Year
		{
			get
			{
				return (uint)theObj["Year"];
			}
		}
	}
}
