/*
 * Holds a target location, source and destination LibraryDataInfo, and a keep-source flag, raising
 * PropertyChanged for each so that bindings can follow edits. Every setter compares with the
 * stored value first and raises the event only on a real change, passing the property name as the
 * string.
 */
using System.ComponentModel;

using ElvaRia.Upload.Components.Controller.Database;

namespace ElvaRia.Upload.Components
{
    public class OnlineDataArchivePara : INotifyPropertyChanged
    {
        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// The null test covers the case of no subscribers; without it, raising an event with no
        /// handlers would throw NullReferenceException.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #endregion

        #region Instance Properties

        private DataLocations targetLocation;
        /// <summary>
        /// Property <see cref="TargetLocation"/>.
        /// </summary>
        public DataLocations TargetLocation
        {
            get { return this.targetLocation; }
            set
            {
                // Enum values compare by value, so setting the same location again raises nothing.
                if (this.targetLocation != value)
                {
                    this.targetLocation = value;
                    // The string must match the property name exactly, since binding listeners
                    // match on it.
                    OnPropertyChanged("TargetLocation");
                }
            }
        }


        private LibraryDataInfo source;
        /// <summary>
        /// Property <see cref="Source"/>.
        /// </summary>
        public LibraryDataInfo Source
        {
            get { return this.source; }
            set
            {
                // LibraryDataInfo is a class with no equality override, so this compares
                // references: a different instance with identical contents still raises Source.
                if (this.source != value)
                {
                    this.source = value;
                    OnPropertyChanged("Source");
                }
            }
        }


        private LibraryDataInfo destination;
        /// <summary>
        /// Property <see cref="Destination"/>.
        /// </summary>
        public LibraryDataInfo Destination
        {
            get { return this.destination; }
            set
            {
                if (this.destination != value)
                {
                    this.destination = value;
                    OnPropertyChanged("Destination");
                }
            }
        }


        private bool keepSourceDataAfterCaching;
        /// <summary>
        /// Property <see cref="KeepSourceDataAfterCaching"/>.
        /// </summary>
        public bool KeepSourceDataAfterCaching
        {
            get { return this.keepSourceDataAfterCaching; }
            set
            {
                if (this.keepSourceDataAfterCaching != value)
                {
                    this.keepSourceDataAfterCaching = value;
                    OnPropertyChanged("KeepSourceDataAfterCaching");
                }
            }
        }

        #endregion Instance Properties
    }
}
