/*
 * Base for models that raise PropertyChanged. Notifications start enabled and can be turned off
 * through RaisingEvent; while off, OnPropertyChanged drops them and does not queue them, so
 * listeners miss those changes for good.
 */
using System.ComponentModel;

namespace ElvaRia.Upload.Forms
{
    internal abstract class ModelBase : INotifyPropertyChanged
    {
        private bool raisingEvent;
        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (!raisingEvent)
                return;

            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        public bool RaisingEvent
        {
            get { return raisingEvent; }
            set
            {
                if (raisingEvent != value)
                    raisingEvent = value;
            }
        }

        public ModelBase()
        {
            this.raisingEvent = true;
        }
    }


}
