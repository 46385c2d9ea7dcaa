/*
 * Event data for the validator's events: the chapter id, the expected file status, any error, a
 * progress value, a validity flag and a database-status flag.
 */
using System;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.Components.Host.Controllers;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.FFProbe;

namespace ElvaRia.Library.Components.Host
{
    public class LibraryContentValidatorEventArgs : EventArgs
    {
        public int ChapterId { get; set; }
        public LibraryFileStatus ExpectingLibraryFileStatus { get; set; }
        public Exception Error { get; set; }
        public Double Progress { get; set; }
        /// <summary>
        /// Three-state: true, false, or null when left unset.
        /// </summary>
        public Boolean? Valid { get; set; }
        public Boolean ValidatedByDatabaseStatus { get; set; }
    }
}
