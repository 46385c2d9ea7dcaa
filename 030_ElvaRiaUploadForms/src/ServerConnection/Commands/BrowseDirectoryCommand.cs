using System;
using System.ComponentModel.Design;
using System.Windows.Input;
using System.Windows.Forms;
using ElvaRia.Upload.Forms.ServerConnection.ViewModels;

namespace ElvaRia.Upload.Forms.ServerConnection.Commands
{
    /// <summary>
    /// Lets the user pick a folder for a path input; the parameter is the path's
    /// InputWithValidationViewViewModel, whose text receives the folder chosen.
    /// </summary>
    internal class BrowseDirectoryCommand : IDisposable, IServiceProvider, ICommand
    {
        private bool disposed;
        private ServiceContainer services;
        private EventHandler canExecuteChangedHandler;

        public BrowseDirectoryCommand(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        ~BrowseDirectoryCommand()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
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

        object IServiceProvider.GetService(Type serviceType)
        {
            return services != null ? services.GetService(serviceType) : null;
        }

        public event EventHandler CanExecuteChanged
        {
            add { canExecuteChangedHandler += value; }
            remove { canExecuteChangedHandler -= value; }
        }

        protected void OnCanExecuteChanged()
        {
            var handler = canExecuteChangedHandler;
            if (handler != null)
                UiInvokeExtensioncs.Dispatch(() => handler(this, EventArgs.Empty));
        }

        public bool CanExecute(object parameter)
        {
            var input = parameter as InputWithValidationViewViewModel;
            return input != null && input.ContentViewViewModel != null && !input.ContentViewViewModel.ReadOnly;
        }

        public void Execute(object parameter)
        {
            if (!CanExecute(parameter))
                return;
            var input = (InputWithValidationViewViewModel)parameter;
            using (var dialog = new FolderBrowserDialog { SelectedPath = input.ContentViewViewModel.Text ?? string.Empty, ShowNewFolderButton = true })
            {
                if (dialog.ShowDialog() == DialogResult.OK)
                    input.ContentViewViewModel.Text = dialog.SelectedPath.TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;
            }
        }
    }
}
