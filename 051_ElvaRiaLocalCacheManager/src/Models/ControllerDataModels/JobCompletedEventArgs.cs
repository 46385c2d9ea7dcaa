/*
 * Tells completion handlers whether a download is still required.
 */
using System;

namespace ElvaRia.LocalCache.Manager.Models.ControllerDataModels
{
    public class JobCompletedEventArgs : EventArgs
    {
        public bool IsDownloadRequired { get; set; }
    }
}
