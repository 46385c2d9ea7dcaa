using System;
using ElvaRia.LocalCache.Manager.Models;

namespace ElvaRia.LocalCache.Manager.Interfaces
{
    /// <summary>
    /// Loads library data either on the calling thread or on a new thread. Results and failures are
    /// reported only through the three events, so handlers must be attached before
    /// LoadLibraryDataAsync is called.
    /// </summary>
    internal interface ILibraryDataManager
    {
        /// <summary>
        /// Raised when the process of library loading has started.
        /// </summary>
        event EventHandler<LibraryDataManagerEventArgs> ProcessStarted;

        /// <summary>
        /// Raised when the process of library loading has completed.
        /// </summary>
        event EventHandler<LibraryDataManagerEventArgs> ProcessCompleted;

        /// <summary>
        /// Raise when the process of library loading has aborted due to errors.
        /// </summary>
        event EventHandler<LibraryDataManagerEventArgs> ProcessAborted;


        /// <summary>
        /// Load library data with given parameter with current thread.
        /// </summary>
        /// <param name="para">The library data manager's parameter.</param>
        void LoadLibraryData(LibraryDataManagerParameter para);

        /// <summary>
        /// Load library data with given parameter with a new thread.
        /// </summary>
        /// <param name="para">The library data manager's parameter.</param>
        void LoadLibraryDataAsync(LibraryDataManagerParameter para);

    }
}
