/*
 * Bindable progress state for one record: the record, a ProcessStatus value, a message and a
 * percentage. Each raises PropertyChanged with its name only when its setter gets a different
 * value. RecordItemCollectionModelController reads Status when an item drops out of the poll
 * results, to decide whether to raise ContentDownloadCompleted.
 */
namespace ElvaRia.Library.DownloadService.Client
{
    using System;
    using System.ComponentModel;
    using System.ServiceModel;

    /// <summary>
    /// Record process progress
    /// </summary>
    public class RecordItemProgress : INotifyPropertyChanged
    {
        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Handlers run on the thread that sets the property, so updates made on a background
        /// thread reach handlers there.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (this.PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #endregion

        /// <summary>
        /// Gets or sets the refreshable record.
        /// </summary>
        public RecordContent Record
        {
            get
            {
                return this.record;
            }
            set
            {
                if (this.record != value)
                {
                    this.record = value;
                    this.OnPropertyChanged("Record");
                }
            }
        }

        /// <summary>
        /// Gets or sets the process status.
        /// </summary>
        public ProcessStatus Status
        {
            get
            {
                return this.status;
            }
            // ProcessStatus is tested as bit flags; completion needs All_Downloaded or
            // All_Deployed set together with None_Error.
            set
            {
                if (this.status != value)
                {
                    this.status = value;
                    this.OnPropertyChanged("Status");
                }
            }
        }

        /// <summary>
        /// Gets or sets the process message.
        /// </summary>
        public string Message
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
                    this.OnPropertyChanged("Message");
                }
            }
        }

        /// <summary>
        /// Gets or sets the process progress where 0 = 0% and 100 = 100%.
        /// </summary>
        public double Progress
        {
            get
            {
                return this.progress;
            }
            // Compared with != on double, so assigning NaN raises the event every time because NaN
            // never equals itself. Values are not clamped to the documented 0 to 100 range.
            set
            {
                if (this.progress != value)
                {
                    this.progress = value;
                    this.OnPropertyChanged("Progress");
                }
            }
        }

        #region Private fields
        private RecordContent record;
        private ProcessStatus status;
        private string message;
        private double progress;
        #endregion

    }
}
