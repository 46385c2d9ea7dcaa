/*
 * Relays progress from a monitored IProgressDisplayer into Message and Progress properties that a
 * bound view can show. SetProgressDisplayer hooks the displayer's PropertyChanged event, and the
 * handler copies its Message unchanged and rescales its Progress by 100. Each setter raises
 * PropertyChanged only when the stored value changes.
 */
using System;
using ElvaRia.Upload.Components;
using System.ComponentModel;

namespace ElvaRia.Upload.Forms.ViewModels
{
    public class LibraryProgressViewModel : IDisposable, INotifyPropertyChanged
    {
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        private bool disposed = false;
        /// <summary>
        /// Sets the disposed flag once, so repeated calls skip the body.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                this.disposed = true;
            }
        }

        #region Event Handlers
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Bindings match the given name against their bound member, so it must equal the property
        /// name exactly.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (this.PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        #endregion

        #region Private Properties
        private string message;
        private int progress;
        private IProgressDisplayer progressDisplayer;
        #endregion

        #region Public Properties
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

        public int Progress
        {
            get
            {
                return this.progress;
            }
            set
            {
                // An equal value raises nothing, so repeated reports of the same progress cause no
                // redundant refresh.
                if (this.progress != value)
                {
                    this.progress = value;
                    this.OnPropertyChanged("Progress");
                }
            }
        }
        #endregion
        public LibraryProgressViewModel()
        {
        }

        public void SetProgressDisplayer(IProgressDisplayer displayer)
        {
            // A displayer that cannot raise change notifications is rejected before any state
            // changes, so the previous displayer stays attached.
            if (!(displayer is INotifyPropertyChanged))
            {
                throw new ArgumentException("main progress displayer must implement INotifyPropertyChanged interface.");
            }

            // Detaching stops the old displayer's updates; a fresh delegate removes the earlier
            // one because delegates compare by target and method.
            if (this.progressDisplayer != null)
            {
                ((INotifyPropertyChanged)this.progressDisplayer).PropertyChanged -= new System.ComponentModel.PropertyChangedEventHandler(monitoredDisplayer_PropertyChanged);
            }

            ((INotifyPropertyChanged)displayer).PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(monitoredDisplayer_PropertyChanged);
            this.progressDisplayer = displayer;
        }

        void monitoredDisplayer_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            IProgressDisplayer displayer = (IProgressDisplayer)sender;
            if (e.PropertyName == "Message")
            {
                this.Message = displayer.Message;
            }
            else if (e.PropertyName == "Progress")
            {
                // The int cast truncates the scaled value, so a displayer Progress of 0.425 gives
                // 42.
                int progress = (int)(displayer.Progress * 100);
                this.Progress = progress;
            }
        }
    }
}
