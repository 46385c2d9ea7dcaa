/*
 * Holds the currently selected record list type, which starts as All. It raises RecordListSelected
 * with the new type whenever the selection is set to a different value, and setting the same value
 * raises nothing. The event and the property can be reached only through IRecordListManager.
 * Service lookups go through a child ServiceContainer, and anything it does not hold is looked up
 * in the parent provider.
 */
using System;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
    internal class RecordListManagerController : IDisposable, IServiceProvider, IRecordListManager
    {
        #region Fields (4)

        private bool disposed = false;
        private System.ComponentModel.Design.ServiceContainer services;
        /// <summary>
        /// The delegate behind the explicit event. An explicit interface event in C# needs add and
        /// remove accessors, and those accessors store the subscribers here.
        /// </summary>
        private EventHandler<RecordListManagerEventArgs> recordListSelectedHandler;
        private RecordListTypes selectedRecordListType;

        #endregion Fields

        #region Constructors (2)

        public RecordListManagerController(IServiceProvider parentProvider)
        {
            services = new System.ComponentModel.Design.ServiceContainer(parentProvider);
            selectedRecordListType = RecordListTypes.All;
        }

        ~RecordListManagerController()
        {
            Dispose(false);
        }

        #endregion Constructors

        #region Methods (5)

        // Public Methods (3)

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        event EventHandler<RecordListManagerEventArgs> IRecordListManager.RecordListSelected
        {
            add
            {
                recordListSelectedHandler += value;
            }
            remove
            {
                recordListSelectedHandler -= value;
            }
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        // Private Methods (1)

        private void OnRecordListSelected(RecordListManagerEventArgs e)
        {
            // With no subscribers nothing happens. Subscribers run synchronously, on the thread
            // that set SelectedRecordListType.
            if (recordListSelectedHandler != null)
            {
                recordListSelectedHandler(this, e);
            }
        }

        // Protected Methods (1)

        protected virtual void Dispose(bool disposing)
        {
            // A second Dispose does nothing. An exception from disposing the container is
            // swallowed, so disposed is still set to true.
            if (!disposed)
            {

                try
                {
                    services.Dispose();
                }
                catch
                {
                }
                disposed = true;
            }
        }

        #endregion Methods

        #region IRecordListManager Members

        RecordListTypes IRecordListManager.SelectedRecordListType
        {
            get
            {
                return selectedRecordListType;
            }
            set
            {
                // Example: changing from All to Failed raises the event once with Failed. Setting
                // Failed again raises nothing.
                if (selectedRecordListType != value)
                {
                    selectedRecordListType = value;
                    OnRecordListSelected(new RecordListManagerEventArgs
                    {
                        RecordListType = value
                    });
                }
            }
        }

        #endregion
    }
}
