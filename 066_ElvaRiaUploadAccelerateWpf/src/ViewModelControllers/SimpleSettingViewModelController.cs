namespace ElvaRia.Upload.Accelerate.Wpf.ViewModelControllers {
    using System;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Windows;

    using ElvaRia.Upload.Accelerate.UiLogic;
    using ElvaRia.Upload.Accelerate.Wpf.Helper;
    using ElvaRia.Upload.Accelerate.Wpf.ViewModels;
    using ElvaRia.Upload.Components;

    using MahApps.Metro.Controls;

    using Application = System.Windows.Application;
    using MessageBox = System.Windows.MessageBox;
    using Window = MahApps.Metro.Controls.MetroWindow;

    /// <summary>
    /// Keeps the SimpleSetting service and the SimpleSettingViewModel in step in both directions. A
    /// change on either side is written to the other through DispatchUtil.
    /// </summary>
    internal class SimpleSettingViewModelController : IDisposable, IServiceProvider {
        #region Fields

        private bool disposed;

        /// <summary>
        /// The services.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// The view model.
        /// </summary>
        private SimpleSettingViewModel viewModel;

        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// Initializes a new instance of the <see cref="SimpleSettingViewModelController"/> class.
        /// </summary>
        /// <param name="parentProvider">
        /// The parent provider.
        /// </param>
        public SimpleSettingViewModelController(IServiceProvider parentProvider) {
            // Services not added to this container are looked up in parentProvider.
            this.services = new ServiceContainer(parentProvider);
            this.viewModel = new SimpleSettingViewModel();
            this.viewModel.PropertyChanged += this.viewModel_PropertyChanged;

            // The parent provider must supply a SimpleSetting, because the result is used with no
            // null check.
            var simpleSettings = this.GetService<SimpleSetting>();
            simpleSettings.PropertyChanged += this.simpleSettings_PropertyChanged;
        }

        /// <summary>
        /// Finalizes an instance of the <see cref="SimpleSettingViewModelController"/> class. 
        ///    Releases unmanaged resources.
        /// </summary>
        ~SimpleSettingViewModelController() {
            this.Dispose(false);
        }

        #endregion

        #region Public Methods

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
            // A second call does nothing. The flag is set even when disposing the container
            // throws.
            if (this.disposed) {
                return;
            }

            // The same cleanup runs whether called from Dispose or from the finalizer, and any
            // exception from the container is dropped.
            try {
                if (disposing) {
                    this.GetService<SimpleSetting>().PropertyChanged -= this.simpleSettings_PropertyChanged;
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
            // Returns the SimpleSettingViewModel created in the constructor through its
            // LibraryViewModel base type, so it is never null.
            return this.viewModel;
        }

        #endregion

        #region Methods

        /// <summary>
        /// The update simple settings panel visibility.
        /// </summary>
        /// <param name="visible">
        /// The visible.
        /// </param>
        private void UpdateSimpleSettingsPanelVisibility(bool visible) {
            // Writes to the view model go through DispatchUtil, like every view-model write in
            // these controllers.
            DispatchUtil.Dispatch(() => this.viewModel.IsSimpleSettingsPanelVisible = visible);
        }
        
        /// <summary>
        /// The update upload video option.
        /// </summary>
        /// <param name="uploadVideoEnabled">
        /// The upload video enabled.
        /// </param>
        private void UpdateUploadVideoOption(bool uploadVideoEnabled) {
            DispatchUtil.Dispatch(() => { this.viewModel.IsVideoUploadOptionEnabled = uploadVideoEnabled; });
        }

        #endregion

        #region Event Handling

        /// <summary>
        /// The view model_ property changed.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void viewModel_PropertyChanged(object sender, PropertyChangedEventArgs e) {
            SimpleSetting simpleSettings = this.GetService<SimpleSetting>();

            // The sender is cast without a check, so only the SimpleSettingViewModel subscribed in
            // the constructor may raise this.
            SimpleSettingViewModel simpleSettingsViewModel = (SimpleSettingViewModel)sender;
            // Properties are matched by literal name, so renaming a view-model property silently
            // stops it reaching SimpleSetting.
            if (e.PropertyName == "IsSimpleSettingsPanelVisible") {
                DispatchUtil.Dispatch(
                    () =>
                    simpleSettings.IsSimpleSettingsEnabled = simpleSettingsViewModel.IsSimpleSettingsPanelVisible);
            }
            else if (e.PropertyName == "IsVideoUploadOptionEnabled") {
                DispatchUtil.Dispatch(
                    () =>
                    simpleSettings.IsVideoUploadEnabled = simpleSettingsViewModel.IsVideoUploadOptionEnabled);
            }
        }

        /// <summary>
        /// The simple settings_ property changed.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void simpleSettings_PropertyChanged(object sender, PropertyChangedEventArgs e) {
            // The sender is cast without a check, so only the SimpleSetting service subscribed in
            // the constructor may raise this.
            var simpleSettings = (SimpleSetting)sender;

            // Only these two property names are forwarded. Any other change on SimpleSetting is
            // ignored.
            if (e.PropertyName == "IsSimpleSettingsEnabled") {
                // An unset (null) setting is shown as a hidden panel, the same as false.
                if (simpleSettings.IsSimpleSettingsEnabled != null)
                {
                    if (simpleSettings.IsSimpleSettingsEnabled.Value) {
                        this.UpdateSimpleSettingsPanelVisibility(true);
                    }
                    else {
                        this.UpdateSimpleSettingsPanelVisibility(false);
                    }
                }
                else {
                    this.UpdateSimpleSettingsPanelVisibility(false);
                }
            }
            else if (e.PropertyName == "IsVideoUploadEnabled") {
                // An unset (null) setting is shown as video upload turned off, the same as false.
                if (simpleSettings.IsVideoUploadEnabled != null) {
                    if (simpleSettings.IsVideoUploadEnabled.Value) {
                        this.UpdateUploadVideoOption(true);
                    }
                    else {
                        this.UpdateUploadVideoOption(false);
                    }
                }
                else {
                    this.UpdateUploadVideoOption(false);
                }
            }
        }

        #endregion
    }
}
