/*
 * Lazily builds one RecordItemCollectionSet that wraps the collection owned by
 * RecordItemCollectionModelController. It finds that controller through its own service container,
 * whose parent is the provider given at construction. The first GetModel call therefore also
 * starts that controller's polling timer; later calls return the same set.
 */
namespace ElvaRia.Library.DownloadService.Client
{
    using ElvaRia.Upload.Components;
    using System;

    /// <summary>
    /// RecordItemCollectionSet model controller class object.
    /// </summary>
    public sealed class RecordItemCollectionSetModelController : IDisposable, IServiceProvider
    {
        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only the private service container is released; the set and the collection controller it
        /// reached are left alone.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    this.services.Dispose();
                }
                catch { }

                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Members

        /// <summary>
        /// Types not added to this container fall through to the parent provider, which is how
        /// RecordItemCollectionModelController is found.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="RecordItemCollectionSetModelController"/> class.
        /// </summary>
        public RecordItemCollectionSetModelController(IServiceProvider parentProvider)
        {
            this.services =
                new System.ComponentModel.Design.ServiceContainer(parentProvider);

            this.accessLock = new object();
        }

        /// <summary>
        /// Destructor.
        /// </summary>
        ~RecordItemCollectionSetModelController()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Get the <see cref="RecordItemCollectionSet"/> model.
        /// </summary>
        /// <returns></returns>
        public RecordItemCollectionSet GetModel()
        {
            // The lock makes concurrent first calls build only one set; the field is written
            // inside the lock and read after it.
            lock (this.accessLock)
            {
                if (this.itemCollectionSet == null)
                {
                    this.itemCollectionSet = new RecordItemCollectionSet();
                    // add collection
                    RecordItemCollectionModelController itemModelController =
                        this.GetService<RecordItemCollectionModelController>();

                    // Reuses the controller's collection instance, so items the poller adds appear
                    // in this set and update ItemAvailable.
                    RecordItemCollection itemCollection = itemModelController.GetModel();

                    this.itemCollectionSet.ItemCollections.Add(itemCollection);
                }
            }

            return this.itemCollectionSet;
        }

        #region Private fields

        private bool disposed;
        private System.ComponentModel.Design.ServiceContainer services;
        private object accessLock;
        private RecordItemCollectionSet itemCollectionSet;

        #endregion
    }



}
