namespace ElvaRia.Upload.Accelerate
{
    using System;
    using System.ComponentModel;
    using ElvaRia.Upload.Components;

    /// <summary>
    /// Codecs info
    /// </summary>
    public class CodecInfo : INotifyPropertyChanged
    {
        /// <summary>
        /// Occurs when [property changed].
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Hardwares the acceleration in use.
        /// </summary>
        private bool? hardwareAccelerationInUse;

        /// <summary>
        /// Called when [property changed].
        /// </summary>
        /// <param name="propertyName">Name of the property.</param>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (this.PropertyChanged != null)
            {
                // Raised synchronously, so handlers run before the setter returns.
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [hardware acceleration in used].
        /// </summary>
        /// <value>
        /// 	<c>true</c> if [hardware acceleration in used]; otherwise, <c>false</c>.
        /// </value>
        public bool? HardwareAccelerationInUse
        {
            get { return this.hardwareAccelerationInUse; }
            set
            {
                // Lifted nullable comparison treats null, true and false as three distinct values,
                // so a change from null to false still notifies.
                if (this.hardwareAccelerationInUse != value)
                {
                    this.hardwareAccelerationInUse = value;
                    OnPropertyChanged("HardwareAccelerationInUse");
                }
            }
        }
    }

    /// <summary>
    /// File Conversion Progress
    /// </summary>
    public class FileConversionProgress : INotifyPropertyChanged
    {
        /// <summary>
        /// Occurs when [property changed].
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Stored as a fraction, not a percent: 0.25 means a quarter done.
        /// </summary>
        private double percentage;
        /// <summary>
        /// Files the conversion state.
        /// </summary>
        private FileConversionStates conversionState;
        private Exception exception;
        private string logFilePath;
        /// <summary>
        /// Called when [property changed].
        /// </summary>
        /// <param name="propertyName">Name of the property.</param>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            // Raised synchronously on the setter's thread, so handlers run before the setter
            // returns.
            if (this.PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Gets or sets the percentage.
        /// </summary>
        /// <value>The percentage.</value>
        public double Percentage
        {
            get { return this.percentage; }
            set
            {
                // Values outside 0 to 1 throw before any field changes. Passing 25 instead of 0.25
                // fails here.
                if (value < 0 || value > 1)
                {
                    throw new ArgumentOutOfRangeException("percentage should between 0 and 1 inclusively.");
                }
                // Exact double comparison, so setting the same value again raises no notification.
                if (this.percentage != value)
                {
                    this.percentage = value;
                    OnPropertyChanged("Percentage");
                }
            }
        }

        /// <summary>
        /// Gets or sets the state of the conversion.
        /// </summary>
        /// <value>The state of the conversion.</value>
        public FileConversionStates ConversionState
        {
            get { return this.conversionState; }
            set
            {
                // Enum states compare by value, so repeating the current state raises nothing.
                if (this.conversionState != value)
                {
                    this.conversionState = value;
                    OnPropertyChanged("ConversionState");
                }
            }
        }

        /// <summary>
        /// Gets or sets the exception.
        /// </summary>
        /// <value>The exception.</value>
        public Exception Exception
        {
            get { return this.exception; }
            set
            {
                // Exceptions compare by reference. A new instance with the same message still
                // notifies.
                if (this.exception != value)
                {
                    this.exception = value;
                    OnPropertyChanged("Exception");
                }
            }
        }

        /// <summary>
        /// Gets or sets the log file path.
        /// </summary>
        /// <value>The log file path.</value>
        public string LogFilePath
        {
            get { return this.logFilePath; }
            set
            {
                // Strings compare by value, so assigning an equal string raises nothing.
                if (this.logFilePath != value)
                {
                    this.logFilePath = value;
                    OnPropertyChanged("LogFilePath");
                }
            }
        }

        public FileConversionProgress()
        {
            // -1 marks that no progress has been reported yet. The setter rejects negatives, so
            // this state cannot return once a value is set. The first set, even to 0, notifies.
            this.percentage = -1;
        }
    }

    /// <summary>
    /// File Search Progress
    /// </summary>
    public class FileSearchProgress : INotifyPropertyChanged, IDisplayer
    {
        /// <summary>
        /// Occurs when [property changed].
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        private string activity;
        private RepositoryFileInfo lastResult;

        /// <summary>
        /// Files the search state.
        /// </summary>
        private FileSearchStates searchState;

        /// <summary>
        /// Called when [property changed].
        /// </summary>
        /// <param name="propertyName">Name of the property.</param>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (this.PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Gets or sets the message.
        /// </summary>
        /// <value>The message.</value>
        public string Message
        {
            get
            {
                // Message is an alias for Activity: reads and writes go to the same field.
                return this.Activity;
            }
            set
            {
                // Only "Activity" is raised, never "Message", so listeners watching Message get no
                // change notification.
                this.Activity = value;
            }
        }

        /// <summary>
        /// Gets or sets the activity.
        /// </summary>
        /// <value>The activity.</value>
        public string Activity
        {
            get { return this.activity; }
            set
            {
                if (this.activity != value)
                {
                    this.activity = value;
                    OnPropertyChanged("Activity");
                }
            }
        }

        /// <summary>
        /// Gets or sets the last result.
        /// </summary>
        /// <value>The last result.</value>
        public RepositoryFileInfo LastResult
        {
            get { return this.lastResult; }
            set
            {
                // Assigning the same instance again raises nothing.
                if (this.lastResult != value)
                {
                    this.lastResult = value;
                    OnPropertyChanged("LastResult");
                }
            }
        }

        /// <summary>
        /// Gets or sets the state of the search.
        /// </summary>
        /// <value>The state of the search.</value>
        public FileSearchStates SearchState
        {
            get { return this.searchState; }
            set
            {
                // Repeating the current search state raises nothing.
                if (this.searchState != value)
                {
                    this.searchState = value;
                    OnPropertyChanged("SearchState");
                }
            }
        }
    }

    /// <summary>
    /// File Upload Progress
    /// </summary>
    public class FileUploadProgress : INotifyPropertyChanged
    {
        /// <summary>
        /// Occurs when [property changed].
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        private double percentage;
        /// <summary>
        /// File upload state.
        /// </summary>
        private FileUploadStates uploadState;
        private Exception exception;

        /// <summary>
        /// Called when [property changed].
        /// </summary>
        /// <param name="propertyName">Name of the property.</param>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (this.PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Gets or sets the percentage.
        /// </summary>
        /// <value>The percentage.</value>
        public double Percentage
        {
            get { return this.percentage; }
            set
            {
                // Same rule as conversion progress: a fraction from 0 to 1, where out-of-range
                // values throw before any field changes.
                if (value < 0 || value > 1)
                {
                    throw new ArgumentOutOfRangeException("percentage should between 0 and 1 inclusively.");
                }
                // Exact double comparison, so repeated reports of the same fraction stay silent.
                if (this.percentage != value)
                {
                    this.percentage = value;
                    OnPropertyChanged("Percentage");
                }
            }
        }

        /// <summary>
        /// Gets or sets the state of the upload.
        /// </summary>
        /// <value>The state of the upload.</value>
        public FileUploadStates UploadState
        {
            get { return this.uploadState; }
            set
            {
                if (this.uploadState != value)
                {
                    this.uploadState = value;
                    OnPropertyChanged("UploadState");
                }
            }
        }

        /// <summary>
        /// Gets or sets the exception.
        /// </summary>
        /// <value>The exception.</value>
        public Exception Exception
        {
            get { return this.exception; }
            set
            {
                // Compared by reference. A different exception object with identical content still
                // notifies.
                if (this.exception != value)
                {
                    this.exception = value;
                    OnPropertyChanged("Exception");
                }
            }
        }

        public FileUploadProgress()
        {
            // Same -1 sentinel as conversion progress: unset until the first report, and not
            // restorable through the setter.
            this.percentage = -1;
        }
    }
}
