/*
 * Builds and caches the view model for the row of accept, apply and cancel buttons, one per Guid
 * given in the request. Callers go through IViewModelController. CreateViewModel casts the object
 * to Parameter and returns the cached entry for that Id, or builds three ButtonViewModels and
 * stores them. GetViewModel only looks up, and RemoveViewModel drops the entry. Service requests
 * go to a ServiceContainer that falls back to the parent provider passed to the constructor, and
 * Dispose releases that container once.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Windows.Input;
using ElvaRia.Upload.Forms.ServerConnection.ViewModels;
using ElvaRia.Upload.Forms.ViewModels;
using ElvaRia.Upload.Forms.ServerConnection.Resources;

namespace ElvaRia.Upload.Forms.ServerConnection.ViewModelControllers
{
    internal class MainControlPanelViewViewModelController :
        IDisposable,
        IServiceProvider,
        IViewModelController
    {
        public MainControlPanelViewViewModelController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);

            viewModels = new Dictionary<Guid, MainControlPanelViewViewModel>();
        }

        /// <summary>
        /// Runs only when Dispose was never called, because Dispose suppresses finalization; the
        /// disposed flag limits the cleanup to one pass.
        /// </summary>
        ~MainControlPanelViewViewModelController()
        {
            Dispose(false);
        }

        bool disposed;

        ServiceContainer services;

        /// <summary>
        /// Holds one view model per Id until RemoveViewModel is called, so repeated CreateViewModel
        /// calls with the same Id return the same instance and ignore any new commands in the
        /// Parameter.
        /// </summary>
        Dictionary<Guid, MainControlPanelViewViewModel> viewModels;

        MainControlPanelViewViewModel CreateViewModel(Parameter para)
        {
            var id = para.Id;
            var acceptCommand = para.AcceptCommand;
            var cancelCommand = para.CancelCommand;
            var applyCommand = para.ApplyCommand;

            // Each button carries the panel's Id as its CommandParameter, and its caption comes
            // from the TextStrings resources.
            var viewModel = new MainControlPanelViewViewModel
            {
                AcceptCommandViewViewModel = new ButtonViewModel
                {
                    Command = acceptCommand,
                    CommandParameter = id,
                    Text = TextStrings.AcceptCommandText
                },
                ApplyCommandViewViewModel = new ButtonViewModel
                {
                    Command = applyCommand,
                    CommandParameter = id,
                    Text = TextStrings.ApplyCommandText
                },
                CancelCommandViewViewModel = new ButtonViewModel
                {
                    Command = cancelCommand,
                    CommandParameter = id,
                    Text = TextStrings.CancelCommandText
                }
            };

            return viewModel;
        }

        MainControlPanelViewViewModel GetViewModel(Parameter para)
        {
            if (viewModels.ContainsKey(para.Id))
            {
                return viewModels[para.Id];
            }

            return null;
        }

        void Register(Parameter para, MainControlPanelViewViewModel viewModel)
        {
            // Dictionary.Add throws on a duplicate Id; CreateViewModel calls this only after a
            // lookup has failed, so that case does not arise there.
            viewModels.Add(para.Id, viewModel);
        }

        void Unregister(Parameter para)
        {
            viewModels.Remove(para.Id);
        }

        public class Parameter
        {
            public Guid Id { get; set; }

            public ICommand AcceptCommand { get; set; }

            public ICommand CancelCommand { get; set; }

            public ICommand ApplyCommand { get; set; }
        }

        #region Implementation of IDisposable

        public void Dispose()
        {
            Dispose(true);

            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // The flag makes repeated Dispose calls do nothing; the empty catch means a failure
            // inside the container still leaves this object marked disposed.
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

        #endregion

        #region Implementation of IServiceProvider

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }

            return null;
        }

        #endregion

        #region Implementation of IViewModelController

        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            // A null argument leaves para null, and reading its Id then throws; an object of any
            // other type throws InvalidCastException.
            var para = (Parameter)parameter;

            var viewModel = GetViewModel(para);

            if (viewModel == null)
            {
                viewModel = CreateViewModel(para);

                Register(para, viewModel);
            }

            return viewModel;
        }

        ViewModelBase IViewModelController.GetViewModel(object parameter)
        {
            var para = (Parameter)parameter;

            return GetViewModel(para);
        }

        void IViewModelController.RemoveViewModel(object parameter)
        {
            var para = (Parameter)parameter;

            var viewModel = GetViewModel(para);

            // An unknown Id is ignored, so removing the same Id twice changes nothing.
            if (viewModel != null)
            {
                Unregister(para);
            }
        }

        #endregion
    }
}
