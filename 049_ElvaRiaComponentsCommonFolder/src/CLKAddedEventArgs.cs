/*
 * Carries the folder and file names that RemoteService.AddCLK passes to its Added event.
 */
using System;

namespace ElvaRia.Components.CommonFolder
{
    public class CLKAddedEventArgs : EventArgs
    {
        public string Folder { get; set; }
        public string FileName { get; set; }
    }
}
