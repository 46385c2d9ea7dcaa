using System.ComponentModel;
using ElvaRia.Wizard;

namespace ElvaRia.Utils
{
    /// <summary>
    /// Base of the wizards' data: a changed property raises PropertyChanged and makes the data dirty.
    /// </summary>
    public class WizardData : IWizardData, INotifyPropertyChanged
    {
        public bool IsDirty { get; set; }

        public bool Cancelled { get; set; }

        public bool Applied { get; set; }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            IsDirty = true;
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
                handler(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
