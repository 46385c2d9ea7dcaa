/*
 * Base class for these view models. OnPropertyChanged raises PropertyChanged with the given name
 * and does nothing when no handler is attached.
 */
using System.ComponentModel;

namespace ElvaRia.Upload.Accelerate.Wpf.ViewModels
{
    abstract class LibraryViewModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
