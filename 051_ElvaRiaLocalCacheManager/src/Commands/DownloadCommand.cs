/*
 * WPF command that queues local cache downloads for the videos selected under a library category.
 * Execute casts its parameter to LibraryCategory and collects the selected videos. If none are
 * chosen it shows an information box and stops. Otherwise it fetches each video's node view model
 * from LibraryVideoNodeViewModelController and asks it to start downloading, as a restart when the
 * node carries an error message. After that it switches the control panel from its start button to
 * the summary line and stop button. Services come from a ServiceContainer layered over the parent
 * provider.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using ElvaRia.LocalCache.Manager.Interfaces;
using ElvaRia.LocalCache.Manager.Models;
using ElvaRia.LocalCache.Manager.ViewModelControllers;
using ElvaRia.LocalCache.Manager.ViewModels;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms;

namespace ElvaRia.LocalCache.Manager.Commands
{
    internal class DownloadCommand : IDisposable, IServiceProvider, ICommand
    {
        #region fields

        bool disposed;
        ServiceContainer services;

        bool _canExecute;

        #endregion


        #region constructors

        public DownloadCommand(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            _canExecute = true;
        }

        ~DownloadCommand()
        {
            Dispose(false);
        }

        #endregion


        #region methods

        #region IDisposable methods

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
                catch { }

                disposed = true;
            }
        }

        #endregion


        #region IServiceProvider methods

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        #endregion


        #region ICommand methods

        bool ICommand.CanExecute(object parameter)
        {
            return _canExecute;
        }

        event EventHandler ICommand.CanExecuteChanged
        {
            add
            {
                canExecuteChangedHandler += value;
            }
            remove
            {
                canExecuteChangedHandler -= value;
            }
        }

        void ICommand.Execute(object parameter)
        {
            // The parameter must be a LibraryCategory, or the cast throws. ToList materialises the
            // selection once, so the count check and the download loop see the same set.
            List<LibraryVideo> selectedVideos = ((LibraryCategory)parameter).GetSelectedVideos().ToList();

            // A count can't be negative, so this is the empty-selection case: zero checked videos
            // shows the notice and queues nothing.
            if (selectedVideos.Count <= 0)
            {
                MessageBox.Show("Please choose videos to download their local cache.", "ElvaRia Local Cache Manager", MessageBoxButton.OK, MessageBoxImage.Information);
                
                return;
            }

            this.DownloadSelectedVideos(selectedVideos);
        }

        private EventHandler canExecuteChangedHandler;
        private void OnCanExecuteChanged(EventArgs e)
        {
            if (canExecuteChangedHandler != null)
            {
                canExecuteChangedHandler(this, e);
            }
        }

        private void RaiseCanExecuteChangedEvent()
        {
            UiInvokeExtensioncs.DispatchWpf(() => this.OnCanExecuteChanged(EventArgs.Empty));
        }

        #endregion

        private void DownloadSelectedVideos(List<LibraryVideo> videos)
        {
            // Resolved once and reused for every video in the loop. A null result from
            // GetViewModel simply skips that video.
            IViewModelController vnVMController = this.GetService<LibraryVideoNodeViewModelController>();

            foreach (LibraryVideo video in videos)
            {
                LibraryVideoNodeViewModel videoNodeVM = 
                    (LibraryVideoNodeViewModel)vnVMController.GetViewModel(new LibraryVideoNodeViewModelController.Parameter() { Video = video });

                if (videoNodeVM != null)
                {
                    // if there is any kind of error, just restart the job, otherwise simply start job;
                    if (!string.IsNullOrEmpty(videoNodeVM.ErrorMessage))
                    {
                        videoNodeVM.StartDownload(true);
                    }
                    else
                    {
                        videoNodeVM.StartDownload(false);
                    }
                }
            }

            // The content view model is fetched with a null parameter. The control panel is
            // changed only after every video has been given its start call.
            LibraryContentViewModel libContentVM = (LibraryContentViewModel)((IViewModelController)this.GetService<LibraryContentViewModelController>()).GetViewModel(null);

            if (libContentVM != null)
            {
                // Hides the start button and shows the summary line and stop button. It then
                // blanks the summary text so the download manager's progress message can fill it
                // as jobs run.
                libContentVM.ControlPanelViewModel.StartCommandViewModelVisibility = Visibility.Collapsed;
                libContentVM.ControlPanelViewModel.SummaryMessageAndStopCommandVisibility = Visibility.Visible;
                libContentVM.ControlPanelViewModel.StopCommandViewModelVisibility = Visibility.Visible;

                libContentVM.ControlPanelViewModel.ContentSummaryMessage = string.Empty;
            }
        }

        #endregion
    }
}
