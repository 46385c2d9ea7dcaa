namespace ElvaRia.Upload.Accelerate.Wpf.ViewModelControllers {
    using System;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Windows;

    using ElvaRia.Upload.Accelerate.UiLogic;
    using ElvaRia.Upload.Accelerate.Wpf.Helper;
    using ElvaRia.Upload.Accelerate.Wpf.ViewModels;
    using ElvaRia.Upload.Components;

    /// <summary>
    /// Copies SplashContent.Message into the SimpleSplashViewModel. This is one-way, and no other
    /// property is forwarded.
    /// </summary>
    internal class SimpleSplashViewModelController : IDisposable, IServiceProvider {
        #region Fields

        /// <summary>
        /// The disposed.
        /// </summary>
        private bool disposed;

        /// <summary>
        /// The services.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// The view model.
        /// </summary>
        private SimpleSplashViewModel viewModel;

        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// Initializes a new instance of the <see cref="SimpleSplashViewModelController"/> class. 
        /// </summary>
        /// <param name="parentProvider">
        /// The parent provider.
        /// </param>
        public SimpleSplashViewModelController(IServiceProvider parentProvider) {
            this.services = new ServiceContainer(parentProvider);
            this.viewModel = new SimpleSplashViewModel();

            // The parent provider must supply a SplashContent, because the result is dereferenced
            // with no null check.
            var content = this.GetService<SplashContent>();
            content.PropertyChanged += this.content_PropertyChanged;
        }

        /// <summary>
        /// Finalizes an instance of the <see cref="SimpleSplashViewModelController"/> class. 
        ///    Releases unmanaged resources.
        /// </summary>
        ~SimpleSplashViewModelController() {
            this.Dispose(false);
        }

        #endregion

        #region Public Methods and Operators

        /// <summary>
        /// The dispose.
        /// </summary>
        public void Dispose() {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The dispose.
        /// </summary>
        /// <param name="disposing">
        /// The disposing.
        /// </param>
        protected virtual void Dispose(bool disposing) {
            // A repeat call does nothing. Exceptions from the container are dropped and the object
            // is still marked disposed.
            if (this.disposed) {
                return;
            }

            try {
                if (disposing) {
                    this.GetService<SplashContent>().PropertyChanged -= this.content_PropertyChanged;
                }
                this.services.Dispose();
            }
            catch {
            }

            this.disposed = true;
        }

        /// <summary>
        /// The get service.
        /// </summary>
        /// <param name="serviceType">
        /// The service type.
        /// </param>
        /// <returns>
        /// The <see cref="T:object"/>.
        /// </returns>
        object IServiceProvider.GetService(Type serviceType) {
            return this.services == null ? null : this.services.GetService(serviceType);
        }

        /// <summary>
        /// The get view model.
        /// </summary>
        /// <returns>
        /// The <see cref="LibraryViewModel"/>.
        /// </returns>
        public LibraryViewModel GetViewModel() {
            // Returns the view model built in the constructor, so it is never null.
            return this.viewModel;
        }

        #endregion

        #region Event Handling

        private void content_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var content = (SplashContent)sender;
            // Matched by literal property name. Other notifications from SplashContent are
            // ignored.
            if (e.PropertyName == "Message")
            {
                // The message is read when the dispatched action runs, not when the event fired.
                DispatchUtil.Dispatch(() => { this.viewModel.Message = content.Message; });
            }
        }

        #endregion
    }
}
