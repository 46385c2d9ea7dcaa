/*
 * Implements IDisplayer by writing each new message to the console, so a value that is set again
 * unchanged is neither stored nor printed twice.
 */
using System;
using System.ComponentModel.Design;
using System.Security.Permissions;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host.Controllers
{
    //
    // Display text message in console window.
    // ================================================================
    //
    internal class ConsoleDisplayer : IDisplayer
    {
        string message;

        #region IDisplayer

        public string Message
        {
            get { return message; }
            set 
            {
                // Only a changed value is stored and printed.
                if (message != value)
                {
                    message = value;
                    Console.WriteLine(message);
                }
            }
        }

        #endregion
    }
}
