/*
 * Holds the last progress value and message handed to it through the IProgressDisplayer and
 * IDisplayer interfaces. Both are explicit implementations, so they are reachable only through an
 * interface reference.
 */
namespace ElvaRia.Upload.Accelerate.UiLogic
{
    using System;
    using ElvaRia.Upload.Components;

    internal class Displayer : IProgressDisplayer, IDisplayer
    {
        private double progress;

        #region IProgressDisplayer Members

        double IProgressDisplayer.Progress
        {
            get
            {
                return this.progress;
            }
            set
            {
                // Stores the value only when it changes; nothing further happens on a change.
                if (this.progress != value)
                {
                    this.progress = value;
                }
            }
        }

        #endregion

        #region IDisplayer Members

        private string message;
        string IDisplayer.Message
        {
            get
            {
                return this.message;
            }
            set
            {
                if (this.message != value)
                {
                    this.message = value;
                }
            }
        }

        #endregion
    }
}
