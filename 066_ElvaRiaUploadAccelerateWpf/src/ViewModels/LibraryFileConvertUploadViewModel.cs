/*
 * Holds the status message and the 0–100 progress value shared by file conversion and upload. Each
 * setter notifies only on a real change, so a first assignment of 0 to Progress raises nothing.
 */
using System;

namespace ElvaRia.Upload.Accelerate.Wpf.ViewModels
{
    internal class LibraryFileConvertUploadViewModel : LibraryViewModel
    {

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

        private int progress;
        public int Progress
        {
            get { return progress; }
            set
            {
                if (progress != value)
                {
                    progress = value;
                    OnPropertyChanged("Progress");
                }
            }
        }
    }
}
