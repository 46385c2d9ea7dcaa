/*
 * Tracks one process's volume: its id, a monitoring flag, the last volume seen, a per-instance id,
 * an access counter, a timer and the AudioSessionEvents sink. Settable properties raise
 * PropertyChanged with the property's name only when the new value differs. Dispose stops and
 * disposes the timer on the first call and clears the field; later calls do nothing.
 */
using System;
using System.ComponentModel;
using System.Threading;

namespace ElvaRia.PlayerComponent
{
    public class VolumeState: IDisposable, INotifyPropertyChanged
    {
        private bool disposed = false;
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // The disposed flag makes repeat calls no-ops. The disposing argument is not checked,
            // so the timer is cleaned up on both paths.
            if (!disposed)
            {
                DisposeTimer(monitorTimer);
                monitorTimer = null;

                disposed = true;
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        int processId;
        public int ProcessId
        {
            get
            {
                return this.processId;
            }
            set
            {
                if (this.processId != value)
                {
                    this.processId = value;
                    OnPropertyChanged("ProcessId");
                }
            }
        }

        bool monitoringVolume;
        public bool MonitoringVolume
        {
            get
            {
                return this.monitoringVolume;
            }
            set
            {
                if (this.monitoringVolume != value)
                {
                    this.monitoringVolume = value;
                    this.OnPropertyChanged("MonitoringVolume");
                }
            }
        }

        float volume;
        public float Volume
        {
            get
            {
                return this.volume;
            }
            internal set
            {
                // Exact float comparison; any difference, however small, raises Volume.
                if (this.volume != value)
                {
                    this.volume = value;
                    this.OnPropertyChanged("Volume");
                }
            }
        }

        Guid id;
        internal Guid Id
        {
            get { return id; }
        }

        /// <summary>
        /// Set to 0 by the constructor; nothing in this class changes it.
        /// </summary>
        internal int accessToken;

        /// <summary>
        /// Internal and mutable so owners can assign it; Dispose stops it and sets it to null.
        /// </summary>
        internal System.Threading.Timer monitorTimer;

        private AudioSessionEvents audioSessonEvents;
        internal AudioSessionEvents AudioSessonEvent
        {
            get { return this.audioSessonEvents; }
            set
            {
                if (this.audioSessonEvents != value)
                {
                    this.audioSessonEvents = value;
                    // The string must match the property name for bound listeners to react.
                    this.OnPropertyChanged("AudioSessonEvent");
                }
            }
        }

        public VolumeState()
        {
            // A fresh Guid per instance; Id has no setter, so it stays fixed for the object's
            // lifetime.
            this.id = Guid.NewGuid();
            this.accessToken = 0;
        }
        private void DisposeTimer(System.Threading.Timer timer)
        {
            if (timer != null)
            {
                try
                {
                    // Stops further callbacks before disposal. Each step swallows its own
                    // exceptions, so a timer that is already disposed (Change then throws
                    // ObjectDisposedException) still reaches Dispose, and DisposeTimer never
                    // throws.
                    timer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite);
                }
                catch
                {
                }
                try
                {
                    timer.Dispose();
                }
                catch
                {
                }
            }
        }
    }
}
