/*
 * Holds a percentage, its "N %" text and a status message for record sync progress. Setting
 * Percentage also sets ProgressText, which keeps the two in step.
 */
using System;

namespace ElvaRia.Upload.Accelerate.Wpf.ViewModels
{
    internal class LibraryRecordProgressViewModel : LibraryViewModel
    {
        public LibraryRecordProgressViewModel()
        {
            // Starts at -1 so that a first assignment of 0 counts as a change, raises
            // PropertyChanged and fills ProgressText with "0 %". Until then ProgressText is null.
            this.percentage = -1;
        }

        private int percentage;
        public int Percentage
        {
            get { return percentage; }
            set
            {
                if (percentage != value)
                {
                    percentage = value;
                    OnPropertyChanged("Percentage");
                    // Runs after the Percentage notification, so the ProgressText notification
                    // follows it. For example, 37 gives "37 %".
                    UpdateProgressText(percentage);
                }
            }
        }

        private string progressText;
        public string ProgressText
        {
            get { return progressText; }
            set
            {
                if (progressText != value)
                {
                    progressText = value;
                    OnPropertyChanged("ProgressText");
                }
            }
        }

        private string message;
        public string Message
        {
            get { return message; }
            set
            {
                if (message != value)
                {
                    message = value;
                    OnPropertyChanged("Message");
                }
            }
        }

        private void UpdateProgressText(int progress)
        {
            ProgressText = String.Format("{0} %", progress);
        }
    }
}
