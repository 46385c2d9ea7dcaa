using System;

namespace CaptureAndConvert.Utilities
{
    /// <summary>
    /// Estimates the time a job still needs from its progress rate since Start. It is given Minimum,
    /// Maximum and Value like a progress bar; each new Value raises Changed.
    /// </summary>
    public class ProgressTimeEvaluator
    {
        private DateTime _started = DateTime.Now;
        private int _startValue;

        public event EventHandler Changed;

        public int Minimum { get; set; }

        public int Maximum { get; set; } = 100;

        private int _value;

        public int Value
        {
            get { return _value; }
            set
            {
                _value = value;
                EventHandler changed = Changed;
                if (changed != null)
                    changed(this, EventArgs.Empty);
            }
        }

        /// <summary>Starts the clock at the current value.</summary>
        public void Start()
        {
            _started = DateTime.Now;
            _startValue = _value;
        }

        /// <summary>Elapsed time × remaining progress / progress made since Start; zero before any progress.</summary>
        public TimeSpan TimeRemain
        {
            get
            {
                int done = _value - _startValue;
                if (done <= 0)
                    return TimeSpan.Zero;
                double elapsed = (DateTime.Now - _started).TotalSeconds;
                return TimeSpan.FromSeconds(Math.Round(elapsed * Math.Max(0, Maximum - _value) / done));
            }
        }
    }
}
