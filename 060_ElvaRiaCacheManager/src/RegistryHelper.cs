using System;
using System.Security;
using Microsoft.Win32;

namespace ElvaRia.Cache.Manager
{
	/// <summary>
	/// Class Registry Helper: simplifies the registry access 
	/// </summary>
	public class RegistryHelper
	{
		#region  Constructors 
		public RegistryHelper()
		{
		}
		#endregion

		#region  CacheServerAddress: the address of the cache server 
		/// <summary>
		/// The path of the cache server
		/// </summary>
		static public string CacheServerAddress
		{
			get
			{
                string strCacheServerAddress = string.Empty;

                RegistryKey hdlRegKey = null;

                try
                {
                    hdlRegKey = Registry.LocalMachine;

                    // OpenSubKey opens the key read-only. A missing key or a denied request
                    // ends in the catch and returns an empty address.
                    hdlRegKey = hdlRegKey.OpenSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home");

                    strCacheServerAddress = (string)hdlRegKey.GetValue("CacheServerAddress", string.Empty);

                    // If the value is absent, the empty default is returned.
                    return strCacheServerAddress;
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.ToString());
                    return string.Empty;
                }
                finally
                {
                    if (hdlRegKey != null)
                    {
                        hdlRegKey.Close();
                    }
                }
			}
		}
		#endregion

		#region  ConversionSchedule: the schedule of conversion run 
		/// <summary>
		/// The conversion schedule
		/// </summary>
		static public ConversionSchedule ConversionSchedule
		{
            get
            {
                // A missing value, a name that does not parse or any registry failure all end as
                // NeverRun.
                ConversionSchedule clScheduleInReg = ConversionSchedule.NeverRun;

                // Get key from registry
                try
                {
                    RegistryKey hdlRegKey = Registry.LocalMachine;

                    // Open the sub key
                    hdlRegKey = hdlRegKey.OpenSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home");

                    // Query the value
                    string strSchedule = (string)hdlRegKey.GetValue(ScheduleSettings.ScheduleRegKeyName, ConversionSchedule.NeverRun);

                    // Convert to enum value
                    clScheduleInReg = (ConversionSchedule)Enum.Parse(typeof(ConversionSchedule), strSchedule, true);

                    // Close the key
                    hdlRegKey.Close();
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.ToString());
                    return ConversionSchedule.NeverRun;
                }

                return clScheduleInReg;
            }
		}
		#endregion

	}
}
