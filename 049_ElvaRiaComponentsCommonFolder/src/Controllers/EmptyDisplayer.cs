/*
 * Implements IDisplayer by keeping progress, message and status values without producing any
 * output.
 */
using System;

namespace ElvaRia.Components.CommonFolder.Controllers
{
    public class EmptyDisplayer : IDisplayer
    {
        private string msg;
        private double prg;
        private int _status;

        public double Progress
        {
            get
            {
                return prg;
            }
            set
            {
                // Values outside 0 to 1 are ignored, and so are values equal to the current one.
                // Setting 1.5 after 0.4 leaves 0.4 in place.
                if (prg != value && value >= 0 && value <= 1)
                {
                    prg = value;
                    DisplayProgress(prg);
                }
            }
        }

        public string Message
        {
            get
            {
                return msg;
            }
            set
            {
                // Only a changed message is stored and passed to DisplayMessage.
                if (msg != value)
                {
                    msg = value;
                    DisplayMessage(msg);
                }
            }
        }

        private void DisplayMessage(string msg)
        {
            
        }

        private void DisplayProgress(double prg)
        {
           
        }

        /// <summary>
        /// Status changes are stored without calling any display method.
        /// </summary>
        public int Status
        {
            get
            {
                return _status;
            }
            set
            {
                if(_status != value)
                {
                    _status = value;
                }
            }
        }
    }
}
