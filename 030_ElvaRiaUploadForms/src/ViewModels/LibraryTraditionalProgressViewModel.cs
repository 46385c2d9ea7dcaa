using System;
using System.ComponentModel;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Forms.ViewModels
{
    /// <summary>
    /// View model of LibraryTraditionalProgressView: the window title, the main message, the
    /// progress message and the progress as a fraction 0..1. A progress displayer set through
    /// SetProgressDisplayer feeds the progress message and the progress.
    /// </summary>
    public class LibraryTraditionalProgressViewModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        private string title;
        private string mainMessage;
        private string progressMessage;
        private double progress;
        private IProgressDisplayer progressDisplayer;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (this.PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        public string Title
        {
            get { return this.title; }
            set { if (this.title != value) { this.title = value; this.OnPropertyChanged("Title"); } }
        }

        public string MainMessage
        {
            get { return this.mainMessage; }
            set { if (this.mainMessage != value) { this.mainMessage = value; this.OnPropertyChanged("MainMessage"); } }
        }

        public string ProgressMessage
        {
            get { return this.progressMessage; }
            set { if (this.progressMessage != value) { this.progressMessage = value; this.OnPropertyChanged("ProgressMessage"); } }
        }

        /// <summary>
        /// Kept within 0..1: 1.5 is stored as 1 and -0.2 as 0.
        /// </summary>
        public double Progress
        {
            get { return this.progress; }
            set
            {
                double fraction = Math.Max(0.0, Math.Min(1.0, value));
                if (this.progress != fraction) { this.progress = fraction; this.OnPropertyChanged("Progress"); }
            }
        }

        public void SetProgressDisplayer(IProgressDisplayer displayer)
        {
            if (!(displayer is INotifyPropertyChanged))
            {
                throw new ArgumentException("main progress displayer must implement INotifyPropertyChanged interface.");
            }
            if (this.progressDisplayer != null)
            {
                ((INotifyPropertyChanged)this.progressDisplayer).PropertyChanged -= monitoredDisplayer_PropertyChanged;
            }
            ((INotifyPropertyChanged)displayer).PropertyChanged += monitoredDisplayer_PropertyChanged;
            this.progressDisplayer = displayer;
        }

        private void monitoredDisplayer_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            IProgressDisplayer displayer = (IProgressDisplayer)sender;
            if (e.PropertyName == "Message")
            {
                this.ProgressMessage = displayer.Message;
            }
            else if (e.PropertyName == "Progress")
            {
                this.Progress = displayer.Progress;
            }
        }
    }
}
