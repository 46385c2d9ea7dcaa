/*
 * Reads and writes per-source DVR preview settings as string values under an HKEY_LOCAL_MACHINE
 * subkey built from a channel number. Each getter opens the key read-only, parses the named value
 * as an integer and keeps a constant default when the key or value is missing. Each setter creates
 * or opens the key for writing and stores the integer as a string. The key is opened and closed
 * inside every call, so no registry handle outlives a call, and a parse exception propagates after
 * the finally block closes the key.
 */
using System;
using ElvaRia.Options.Data;
using Microsoft.Win32;


namespace ElvaRia.Options.Controllers
{
    class DvrRegistrySettingController
    {
        #region constants

        /// <summary>
        /// Prefix to which the constructor appends the channel number directly, with no separator.
        /// </summary>
        const String DVR_SETTING_PATH_PREFIX = "SOFTWARE\\ElvaRia\\ElvaRia DVR\\Source";
        /// <summary>
        /// Public default VMR version, matching the VMR7 that GetVmrVersion returns when nothing is
        /// stored.
        /// </summary>
        public const Data.VmrVersion DEFAULT_VMR_VERSION = Data.VmrVersion.VMR7;
        const String VMR_NAME = "VMR";

        /// <summary>
        /// The hardware-acceleration flag defaults to on (1) when the value is absent or empty; the
        /// CSC flag below defaults to off (0).
        /// </summary>
        const int DEFAULT_ELECARDHA_VALUE = 1;
        const String ELECARDHA_NAME = "ElecardHA";

        const int DEFAULT_ELECARDCSC_VALUE = 0;
        const String ELECARDCSC_NAME = "ElecardCsc";

        #endregion

        #region private members

        /// <summary>
        /// Full subkey path under HKEY_LOCAL_MACHINE; it stays null only when the protected
        /// constructor is used alone, and the registry calls below need it set.
        /// </summary>
        String strRegKeyPath;

        #endregion

        #region default constructor

        protected DvrRegistrySettingController()
        {
            strRegKeyPath = null;
        }

        #endregion

        #region parameter constructor

        /// <summary>
        /// Any int is accepted and appended with its default formatting.
        /// </summary>
        public DvrRegistrySettingController(int intChannelID)
            : this()
        {
            // For source 1 the key is SOFTWARE\ElvaRia\ElvaRia DVR\Source1.
            strRegKeyPath = String.Format("{0}{1}", DVR_SETTING_PATH_PREFIX, intChannelID);
        }

        #endregion

        #region VMR version methods

        /// <summary>
        /// Casts the stored number to the enum without checking that it is defined: a stored "9"
        /// gives VMR9, a stored "8" gives a value with no enum name, and a missing key or value
        /// gives VMR7. An empty or non-numeric string makes Int32.Parse throw.
        /// </summary>
        public Data.VmrVersion GetVmrVersion()
        {
            object oriVmrVersion = null;
            Data.VmrVersion objVmrVersion = Data.VmrVersion.VMR7;

            String strVmrVersion = null;

            RegistryKey dvrRegistrySubKey = null;

            try
            {
                dvrRegistrySubKey = Registry.LocalMachine.OpenSubKey(this.strRegKeyPath, false);

                if (dvrRegistrySubKey != null)
                {
                    oriVmrVersion = dvrRegistrySubKey.GetValue(DvrRegistrySettingController.VMR_NAME);

                    if (oriVmrVersion != null)
                    {
                        // ToString lets both string and DWORD registry values reach the same
                        // parse.
                        strVmrVersion = oriVmrVersion.ToString();

                        objVmrVersion = (Data.VmrVersion)Enum.ToObject(typeof(Data.VmrVersion), Int32.Parse(strVmrVersion));
                    }
                }
            }
            finally
            {
                if (dvrRegistrySubKey != null)
                {
                    dvrRegistrySubKey.Close();
                }
            }

            return objVmrVersion;
        }

        /// <summary>
        /// Stores the enum's numeric value as a string, e.g. VMR9 is written as "9", which
        /// GetVmrVersion parses back.
        /// </summary>
        public void SetVmrVersion(Data.VmrVersion newVersion)
        {
            RegistryKey dvrRegistrySubKey = null;

            try
            {
                // CreateSubKey opens the key with write access, or creates it if it is absent;
                // writing under HKEY_LOCAL_MACHINE generally needs administrator rights.
                dvrRegistrySubKey = Registry.LocalMachine.CreateSubKey(this.strRegKeyPath);

                if (dvrRegistrySubKey != null)
                {
                    dvrRegistrySubKey.SetValue(DvrRegistrySettingController.VMR_NAME, ((int)newVersion).ToString());
                }
            }
            finally
            {
                if (dvrRegistrySubKey != null)
                {
                    dvrRegistrySubKey.Close();
                }
            }
        }

        #endregion

        #region Elecard HA Methods

        /// <summary>
        /// Unlike GetVmrVersion, this skips an empty string and keeps the default of 1. Any stored
        /// value of 1 or more counts as enabled, so "2" returns true, while "0" and "-1" return
        /// false.
        /// </summary>
        public Boolean GetElecardHaEnableStatus()
        {
            Object objEnableStatus = null;
            int intElecardHaEnableStatus = DEFAULT_ELECARDHA_VALUE;
           
            string strElecardHaValue = null;

            RegistryKey dvrRegistrySubKey = null;

            try
            {
                dvrRegistrySubKey = Registry.LocalMachine.OpenSubKey(this.strRegKeyPath, false);

                if (dvrRegistrySubKey != null)
                {
                    objEnableStatus = dvrRegistrySubKey.GetValue(DvrRegistrySettingController.ELECARDHA_NAME);

                    if (objEnableStatus != null)
                    {
                        strElecardHaValue = objEnableStatus.ToString();

                        if (strElecardHaValue != null && strElecardHaValue.Length > 0)
                        {
                            intElecardHaEnableStatus = Int32.Parse(strElecardHaValue);
                        }
                    }
                }
            }
            finally
            {
                if (dvrRegistrySubKey != null)
                {
                    dvrRegistrySubKey.Close();
                }
            }

            return intElecardHaEnableStatus >= DEFAULT_ELECARDHA_VALUE;
        }

        /// <summary>
        /// Writes "1" for true and "0" for false; the branch below always replaces the initial
        /// default.
        /// </summary>
        public void SetElecardHaEnableStatus(Boolean enabled)
        {
            int intEnableStatus = DEFAULT_ELECARDHA_VALUE;

            RegistryKey dvrRegistrySubKey = null;

            if (enabled)
            {
                intEnableStatus = 1;
            }
            else
            {
                intEnableStatus = 0;
            }
            
            try
            {
                dvrRegistrySubKey = Registry.LocalMachine.CreateSubKey(this.strRegKeyPath);

                if (dvrRegistrySubKey != null)
                {
                    dvrRegistrySubKey.SetValue(DvrRegistrySettingController.ELECARDHA_NAME, intEnableStatus.ToString());
                }
            }
            finally
            {
                if (dvrRegistrySubKey != null)
                {
                    dvrRegistrySubKey.Close();
                }
            }
        }

        #endregion

        #region Elecard CSC Methods

        /// <summary>
        /// Parses the value the same way as the HA getter, but a missing or empty value leaves 0,
        /// which is below the threshold of 1 and so reads as disabled; a stored "1" reads as
        /// enabled.
        /// </summary>
        public Boolean GetElecardCscEnableStatus()
        {
            Object objEnableStatus = null;
            int intElecardCscEnableStatus = DEFAULT_ELECARDCSC_VALUE;

            string strElecardCscValue = null;

            RegistryKey dvrRegistrySubKey = null;

            try
            {
                dvrRegistrySubKey = Registry.LocalMachine.OpenSubKey(this.strRegKeyPath, false);

                if (dvrRegistrySubKey != null)
                {
                    objEnableStatus = dvrRegistrySubKey.GetValue(DvrRegistrySettingController.ELECARDCSC_NAME);

                    if (objEnableStatus != null)
                    {
                        strElecardCscValue = objEnableStatus.ToString();

                        if (strElecardCscValue != null && strElecardCscValue.Length > 0)
                        {
                            intElecardCscEnableStatus = Int32.Parse(strElecardCscValue);
                        }
                    }
                }
            }
            finally
            {
                if (dvrRegistrySubKey != null)
                {
                    dvrRegistrySubKey.Close();
                }
            }

            return intElecardCscEnableStatus >= DEFAULT_ELECARDHA_VALUE;
        }

        /// <summary>
        /// Writes "1" or "0" under the CSC value name, which the getter above reads back as true or
        /// false.
        /// </summary>
        public void SetElecardCscEnableStatus(Boolean enabled)
        {
            int intEnableStatus = DEFAULT_ELECARDCSC_VALUE;

            RegistryKey dvrRegistrySubKey = null;

            if (enabled)
            {
                intEnableStatus = 1;
            }
            else
            {
                intEnableStatus = 0;
            }

            try
            {
                dvrRegistrySubKey = Registry.LocalMachine.CreateSubKey(this.strRegKeyPath);

                if (dvrRegistrySubKey != null)
                {
                    dvrRegistrySubKey.SetValue(DvrRegistrySettingController.ELECARDCSC_NAME, intEnableStatus.ToString());
                }
            }
            finally
            {
                if (dvrRegistrySubKey != null)
                {
                    dvrRegistrySubKey.Close();
                }
            }
        }

        #endregion
    }
}
