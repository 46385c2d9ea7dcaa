using System.ComponentModel;

namespace ElvaRia.LocalCache.Manager.ViewModels
{
    /// <summary>
    /// Base for all view models here. Every property setter routes its notification through
    /// OnPropertyChanged.
    /// </summary>
    public abstract class ViewModelBase : INotifyPropertyChanged
    {
        private bool raisingEvent;

        #region INotifyPropertyChanged Members//=========================================//

        public event PropertyChangedEventHandler PropertyChanged;
        
        protected virtual void OnPropertyChanged(string propertyName) {
            // Only raise the event if raising events is enabled
            if (raisingEvent) {
                // Create a copy of the delegate that will contain 
                // a list of methods whos events have been published 
                // by this publisher 
                var handler = PropertyChanged; 
 
                // If there are any methods registered, invoke them
                // now. 
                if (handler != null) { 
                    handler(this, new PropertyChangedEventArgs(propertyName)); 
                } 
            }   
        }
        #endregion//-----------------------------------------------------------------//

        /// <summary>
        /// When false, every OnPropertyChanged call is dropped. Changes made meanwhile are not
        /// replayed when it is set back to true. It starts as true.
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

        #region Constructors

        public ViewModelBase()
        {
            this.raisingEvent = true;
        }
        
        #endregion Constructors
    }
}
