/*
 * Holds a progress value and a message as plain auto-properties, reachable only through the
 * IProgressDisplayer and IDisplayer interfaces.
 */
using System;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
    class ProgressDisplayer : IProgressDisplayer, IDisplayer
    {
        #region IProgressDisplayer Members

        double IProgressDisplayer.Progress { get; set; }

        #endregion

        #region IDisplayer Members

        string IDisplayer.Message { get; set; }

        #endregion
    }
}
