/*
 * Base for all models, providing INotifyPropertyChanged. Derived setters call OnPropertyChanged,
 * which raises PropertyChanged only while RaisingEvent is true and a handler is attached.
 * RaisingEvent starts as true in the constructor and can be turned off to silence notifications
 * during bulk updates.
 */
using System.ComponentModel;

namespace ElvaRia.LocalCache.Manager.Models
{
    public abstract class ModelBase : INotifyPropertyChanged
    {
        private bool raisingEvent;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// When RaisingEvent is false the change is dropped, not queued, so listeners never hear of
        /// changes made while it was off.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (!raisingEvent)
            {
                return;
            }

            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Toggling this raises no notification of its own.
        /// </summary>
        public bool RaisingEvent
        {
            get
            {
                return raisingEvent;
            }

            set
            {
                if (raisingEvent != value)
                {
                    raisingEvent = value;
                }
            }
        }

        /// <summary>
        /// Events are on by default, so setters run during object initialization notify any handler
        /// already attached.
        /// </summary>
        public ModelBase()
        {
            this.raisingEvent = true;
        }
    }
}
