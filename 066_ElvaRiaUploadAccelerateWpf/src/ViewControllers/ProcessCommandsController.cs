namespace ElvaRia.Upload.Accelerate.Wpf.ViewControllers {
    using System;
    using System.ComponentModel.Design;
    using System.Windows;
    using System.Windows.Input;

    using ElvaRia.Upload.Accelerate.UiLogic;
    using ElvaRia.Upload.Accelerate.Wpf.Commands;
    using ElvaRia.Upload.Accelerate.Wpf.ViewModelControllers;
    using ElvaRia.Upload.Components;
    using ElvaRia.Upload.Components.Controller;

    /// <summary>
    /// Attaches the handlers for the synchronise and sync-or-cancel commands to a UI element. Each
    /// handler resolves its controller from the services on every call.
    /// </summary>
    internal class ProcessCommandsController : IDisposable, IServiceProvider {
        #region Fields

        /// <summary>
        /// The disposed.
        /// </summary>
        private bool disposed;

        /// <summary>
        /// The services.
        /// </summary>
        private ServiceContainer services;

        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ProcessCommandsController"/> class.
        /// </summary>
        /// <param name="parentProvider">
        /// The parent provider.
        /// </param>
        public ProcessCommandsController(IServiceProvider parentProvider) {
            this.services = new ServiceContainer(parentProvider);
        }

        /// <summary>
        /// Finalizes an instance of the <see cref="ProcessCommandsController"/> class. 
        ///    Releases unmanaged resources.
        /// </summary>
        ~ProcessCommandsController() {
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
            if (this.disposed) {
                return;
            }

            try {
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
        /// The bind commands.
        /// </summary>
        /// <param name="ui">
        /// The ui.
        /// </param>
        public void BindCommands(UIElement ui) {
            // Bound on ui, so only commands raised within its element tree reach these handlers.
            var synchronizingBinding = new CommandBinding(ProcessCommands.SynchronizeRecords);
            synchronizingBinding.CanExecute += this.synchronizingBinding_CanExecute;
            synchronizingBinding.Executed += this.synchronizingBinding_Executed;
            ui.CommandBindings.Add(synchronizingBinding);

            var syncAndCancelBinding = new CommandBinding(ProcessCommands.SynchronizeAndCancelRecords);
            syncAndCancelBinding.CanExecute += this.synchronizingAndCancelBinding_CanExecute;
            syncAndCancelBinding.Executed += this.synchronizingAndCancelBinding_Executed;
            ui.CommandBindings.Add(syncAndCancelBinding);
        }

        #endregion

        #region Event Handling

        /// <summary>
        /// The synchronizing binding_ can execute.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void synchronizingBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e) {
            // FileSyncProcessController must be resolvable. WPF re-queries this often, and the
            // command stays disabled while a sync is running.
            var controller = this.GetService<FileSyncProcessController>();
            e.CanExecute = !controller.Running;


        }

        /// <summary>
        /// The synchronizing binding_ executed.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void synchronizingBinding_Executed(object sender, ExecutedRoutedEventArgs e) {
            // Runs on the UI thread that raised the command.
            this.GetService<FileSyncProcessController>().Start(false);
        }

        private void synchronizingAndCancelBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // LibrarySyncCommandViewModelController decides whether sync-or-cancel is allowed, and
            // it must be registered with the provider.
            var controller = this.GetService<LibrarySyncCommandViewModelController>();
            e.CanExecute = controller.CanExecuteCommand();
        }

        private void synchronizingAndCancelBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            this.GetService<LibrarySyncCommandViewModelController>().ExecuteCommand();
        }
        #endregion
    }
}
