/*
 * Starts the application. Logging is set up for this assembly and two libraries so that all three
 * write through one logger. The link manager form then runs until it closes, and the logger is
 * closed afterwards. Failures in logging setup or shutdown are printed to the console, and the
 * program carries on.
 */
using System;
using System.Windows.Forms;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Forms
{
    internal static class Driver
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        private static void Main()
        {
			Application.EnableVisualStyles();
            try
            {
                // Start Initialization
                new CvLog();
                new Components.CvLog();
                new ElvaRiaPackageUtil.CvLog();
                // Initialize Logger
                LoggerManager<CvLogger>.InitializeLogger();
                // Duplicate to library Logger
                Components.CvLog.Logger = LoggerManager<CvLogger>.Logger;
                ElvaRiaPackageUtil.CvLog.Logger = LoggerManager<CvLogger>.Logger;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
            // Display the main form
            ShowWirelessLinkForm();
            try
            {
                LoggerManager<CvLogger>.CloseLogger();
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }

        private static void ShowWirelessLinkForm()
        {
            Application.Run(new frmLinkManager());
        }
    }
}
