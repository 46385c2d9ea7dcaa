/*
 * Keeps two process-wide log paths in static fields behind static read-write properties. Both
 * start as empty strings until something assigns them, and because every member is static, no
 * instance is needed to read or write them.
 */
using System;

namespace ElvaRia.Cache.Manager
{
    /// <summary>
    /// Class PathTools: retrieving application path
    /// </summary>
    public class PathTools
    {
        #region Constructor
        public PathTools()
        {
        }
        #endregion

        #region GeneralLogPath
        static private string m_strGeneralLogPath = String.Empty;
        static public string GeneralLogPath
        {
            set { m_strGeneralLogPath = value; }
            get { return m_strGeneralLogPath; }
        }
        #endregion

        #region ConversionLogPath
        static private string m_strConversionLogPath = String.Empty;
        static public string ConversionLogPath
        {
            set { m_strConversionLogPath = value; }
            get { return m_strConversionLogPath; }
        }
        #endregion
    }
}
