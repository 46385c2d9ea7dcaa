/*
 * Holds a cache server address and a conversion schedule. It can compare them with, and copy them
 * from, another instance, and write them to the local-machine registry. Save writes three values
 * into the same Home subkey in a fixed order: the address, the schedule text, and a local-cache
 * flag derived from the schedule. The static name properties let other code find these values; the
 * status value name is exposed but not written here.
 */
using Microsoft.Win32;
using ElvaRiaPackageUtil;

namespace ElvaRia.Cache.Manager
{
    public class ScheduleSettings
    {
        /// <summary>
        /// Name of the registry value that receives the schedule's ToString text.
        /// </summary>
        private static readonly string SCHEDULE_REGKEY_NAME = "ScheduledTaskOption";
        private static readonly string STATUS_REGKEY_NAME = "ScheduledTaskStatus";

        private ConversionSchedule m_csdSchedule;
        private string m_strServerAddress = string.Empty;

        public ScheduleSettings()
        { }

        public ScheduleSettings(string strAddress, ConversionSchedule csdSchedule)
        {
            m_strServerAddress = strAddress;
            m_csdSchedule = csdSchedule;
        }

        /// <summary>
        /// The &amp;&amp; operator stops at the first write that fails, so the later writes are
        /// skipped while earlier ones stay in the registry. Save returns true only when all three
        /// writes succeed.
        /// </summary>
        public bool Save()
        {
            if (saveAddress() && saveSchedule() && saveCacheCookie()) {
                return true;
            }

            return false;
        }

        private bool saveAddress()
        {
            RegistryKey hdlMachineKey = null;

            try {
                hdlMachineKey = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home");
                // When CreateSubKey returns null, nothing is written and the call reports failure.
                if (hdlMachineKey != null) {
                    hdlMachineKey.SetValue("CacheServerAddress", m_strServerAddress);
                    return true;
                }

                return false;
            }
            catch (System.Exception e) {
                System.Console.WriteLine(e.ToString());
                return false;
            }
            finally {
                if (hdlMachineKey != null) {
                    hdlMachineKey.Close();
                }
            }
        }

        private bool saveSchedule()
        {
            RegistryKey hdlMachineScheduleKey = null;

            try {
                hdlMachineScheduleKey = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home");
                // The schedule is stored as its ToString text, not as a number.
                hdlMachineScheduleKey.SetValue(SCHEDULE_REGKEY_NAME, m_csdSchedule.ToString());

                return true;
            }
            catch (System.Exception e) {
                System.Console.WriteLine(e.ToString());
                return false;
            }
            finally {
                if (hdlMachineScheduleKey != null) {
                    hdlMachineScheduleKey.Close();
                }
            }
        }

        private bool saveCacheCookie()
        {
            RegistryKey hdlMachineCacheCookieKey = null;

            try {
                hdlMachineCacheCookieKey = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home");
                // NeverRun maps to 0 and every other schedule maps to 1. Because these are int
                // arguments, they are stored as DWORD values.
                if (m_csdSchedule == ConversionSchedule.NeverRun) {
                    hdlMachineCacheCookieKey.SetValue("LocalCacheEnabled", 0);
                }
                else {
                    hdlMachineCacheCookieKey.SetValue("LocalCacheEnabled", 1);
                }

                return true;
            }
            catch (System.Exception e) {
                System.Console.WriteLine(e.ToString());
                return false;
            }
            finally {
                if (hdlMachineCacheCookieKey != null) {
                    hdlMachineCacheCookieKey.Close();
                }
            }
        }

        /// <summary>
        /// Returns false when the argument is null. Returns true when the addresses differ under
        /// case-sensitive Equals or the schedules differ. This instance's ServerAddress must not be
        /// null, because Equals is called on it.
        /// </summary>
        public bool HasDifferentSettings(ScheduleSettings foreignSettings)
        {
            if (foreignSettings == null) {
                return false;
            }

            bool bIsAddressChanged = false;
            bool bIsScheduleChanged = false;

            if (!ServerAddress.Equals(foreignSettings.ServerAddress)) {
                bIsAddressChanged = true;
            }

            if (Schedule != foreignSettings.Schedule) {
                bIsScheduleChanged = true;
            }

            if (bIsAddressChanged || bIsScheduleChanged) {
                return true;
            }

            return false;
        }

        /// <summary>
        /// A null source resets this instance to an empty address and NeverRun instead of leaving
        /// the old values in place.
        /// </summary>
        public void CopySettings(ScheduleSettings sourceSettings)
        {
            if (sourceSettings == null) {
                ServerAddress = string.Empty;
                Schedule = ConversionSchedule.NeverRun;
                return;
            }

            ServerAddress = sourceSettings.ServerAddress;
            Schedule = sourceSettings.Schedule;
        }

        public string ServerAddress
        {
            set { m_strServerAddress = value; }
            get { return m_strServerAddress; }
        }

        public ConversionSchedule Schedule
        {
            set { m_csdSchedule = value; }
            get { return m_csdSchedule; }
        }

        /// <summary>
        /// Lets other code read the schedule value name that saveSchedule writes.
        /// </summary>
        public static string ScheduleRegKeyName
        {
            get { return SCHEDULE_REGKEY_NAME; }
        }

        public static string StatusRegKeyName
        {
            get { return STATUS_REGKEY_NAME; }
        }
    }
}
