/*
 * Formats values for the library tree: byte counts as a rounded size with a unit, a status message
 * for each video, and visibilities for checkboxes and download icons. The static constructor fills
 * the unit list once. Each video message passes through a helper that cuts off everything up to an
 * error prefix.
 */
namespace ElvaRia.LocalCache.Manager.ViewModelControllers
{
    #region Import

    using System;
    using System.Collections.Generic;
    using ElvaRia.Upload.Components;
    using System.Windows;
    using ElvaRia.LocalCache.Manager.Models;
    using ElvaRia.LocalCache.Manager.Resources;

    #endregion Import

    #region Definition

    /// <summary>
    /// TextUtil.
    /// </summary>
    static class TextUtil
    {
        #region Fields

        /// <summary>
        /// Step between units; each pass of the loop divides by this.
        /// </summary>
        private const int MAX_SIZE_INT_UNIT = 1024;
        private const string SHORTEN_PATTERN = "Error: ";
        /// <summary>
        /// Unit names in ascending order; ConvertSizeToUnit walks them by index, so their order
        /// sets the scale.
        /// </summary>
        private static List<string> unitNames;

        #endregion Fields

        #region Class Methods

        /// <summary>
        /// TextUtil's constructor.
        /// </summary>
        static TextUtil()
        {
            unitNames = new List<string>();
            unitNames.Add("KB");
            unitNames.Add("MB");
            unitNames.Add("GB");
        }

        /// <summary>
        /// Convert some size from byte to other unit.
        /// For example KB, MB, GB, etc...
        /// </summary>
        /// <param name="sizeInByte"></param>
        /// <param name="sizeInUnit"></param>
        /// <param name="unitName"></param>
        public static void ConvertSizeToUnit(long sizeInByte,
            out double sizeInUnit, out string unitName)
        {
            //Init value
            sizeInUnit = sizeInByte;
            // Sizes of 1 or less, including 0, get the singular name; 2 gives "bytes".
            unitName = sizeInUnit > 1 ? "bytes" : "byte";

            // Below 1024 the raw byte count is returned unrounded; for example, 512 gives 512
            // bytes.
            if (sizeInUnit < MAX_SIZE_INT_UNIT)
                return;
            for (int i = 0; i < unitNames.Count; i++)
            {
                //Calculate each unit
                sizeInUnit /= MAX_SIZE_INT_UNIT;
                unitName = unitNames[i];
                if (sizeInUnit < MAX_SIZE_INT_UNIT)
                {
                    //Control the decimal point
                    if (sizeInUnit >= 100)
                    {
                        sizeInUnit = Math.Round(sizeInUnit, 0);
                    }
                    else if (sizeInUnit >= 10)
                    {
                        sizeInUnit = Math.Round(sizeInUnit, 1);
                    }
                    else
                    {
                        sizeInUnit = Math.Round(sizeInUnit, 2);
                    }
                    return;
                }
                // Past the last unit the value stays in GB, rounded to a whole number; for
                // example, 2 TB ends as 2048 GB.
                if (i == unitNames.Count - 1)
                {
                    sizeInUnit = Math.Round(sizeInUnit, 0);
                }
            }
        }

        /// <summary>
        /// Get message depends on state
        /// </summary>
        /// <param name="video"></param>
        /// <returns></returns>
        public static string GetMessage(LibraryVideo video)
        {
            string message = string.Empty;
            // Unsynced videos get the no-link message; synced videos whose Selected is not true
            // get an empty string.
            if (!video.SyncOnline)
            {
                message = TextStrings.NoLinkMessage;
            }
            else if (video.Selected == true)
            {
                message = TextStrings.ReadyToDownloadMessage;
            }
            message = GetShortenMessage(message);
            return message;
        }

        /// <summary>
        /// Get Checkbox Visibility depends on state
        /// </summary>
        /// <param name="checkable"></param>
        /// <returns></returns>
        public static Visibility GetCheckboxVisibility(bool? checkable)
        {
            Visibility visibility = Visibility.Visible;
            // null gives Collapsed, which takes no layout space; false gives Hidden, which keeps
            // the space; true gives Visible.
            if (checkable.HasValue)
            {
                if (checkable.Value)
                {
                    visibility = Visibility.Visible;
                }
                else
                {
                    visibility = Visibility.Hidden;
                }
            }
            else
            {
                visibility = Visibility.Collapsed;
            }
            return visibility;
        }

        /// <summary>
        /// Get download icon visibility.
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        public static Visibility GetDownloadIconVisibility(LibraryVideo model)
        {
            // Visible only for a synced video whose Selected is true; every other case is
            // Collapsed.
            Visibility visibility = Visibility.Collapsed;
            if (model.SyncOnline)
            {
                if (model.Selected == true)
                {
                    visibility = Visibility.Visible;
                }
                else
                {
                    visibility = Visibility.Collapsed;
                }
            }
            return visibility;
        }

        #endregion Class Methods


        /// <summary>
        /// Shorten any strings with error message but remain Exception message.
        /// </summary>
        /// <param name="message"></param>
        /// <returns></returns>
        private static string GetShortenMessage(string message)
        {
            if (string.IsNullOrEmpty(message))
            {
                return message;
            }

            // Cuts everything up to and including the first "Error: ", but only when text follows
            // it. For example, "Load Error: timeout" gives "timeout", while a message that ends
            // with the prefix is kept whole.
            int pLen = SHORTEN_PATTERN.Length;
            int i = message.IndexOf(SHORTEN_PATTERN);
            int j = i + pLen;
            if (i >= 0)
            {
                if (message.Length > j)
                {
                    message = message.Substring(j);
                }
            }
            return message;
        }
    }

    #endregion Definition
}
