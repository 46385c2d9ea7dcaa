/*
 * Converts progress events from an IProgressCalculator into a percentage and a "n/m videos
 * processed" message on a view model created in the constructor. The constructor resolves the
 * calculator through a ServiceContainer over the parent provider, subscribes to ProcessProgressed
 * and then sets RaiseEvent to true. Each event is mapped by its state. For the Initial, Processing
 * and Completed states the result is applied to the view model through DispatchUtil.Dispatch.
 * Dispose unsubscribes and disposes the container.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;
using System.Windows;
using ElvaRia.Upload.Accelerate.Wpf.ViewModels;
using System.IO;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Accelerate.Wpf.Helper;

namespace ElvaRia.Upload.Accelerate.Wpf.ViewModelControllers
{
    class LibraryRecordProgressViewModelController : IDisposable, IServiceProvider
    {
        private bool disposed;
        private ServiceContainer services;
        private object accessLock;
        private LibraryRecordProgressViewModel viewModel;

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    if (disposing)
                    {
                        IProgressCalculator progressCalculator = this.GetService<IProgressCalculator>();
                        progressCalculator.ProcessProgressed -= new EventHandler<ProgressEventArgs>(this.progressCalculator_ProcessProgressed);
                    }
                    this.services.Dispose();
                }
                catch { }
                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            return null;
        }

        #endregion
        public LibraryRecordProgressViewModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            this.accessLock = new object();
            // Created eagerly, unlike in the sibling controllers, so GetViewModel never returns
            // null and the progress handler needs no null check.
            viewModel = new LibraryRecordProgressViewModel();

            IProgressCalculator progressCalculator = this.GetService<IProgressCalculator>();
            progressCalculator.ProcessProgressed += new EventHandler<ProgressEventArgs>(this.progressCalculator_ProcessProgressed);
            // Set only after the handler is attached.
            progressCalculator.RaiseEvent = true;
        }

        /// <summary>
        /// Returns the instance built in the constructor.
        /// </summary>
        public LibraryViewModel GetViewModel()
        {
            return viewModel;
        }

        private void progressCalculator_ProcessProgressed(object sender, ProgressEventArgs e)
        {
            IProgressCalculator calculator = (IProgressCalculator)sender;

            // Stays false for any state other than the three handled below, and in that case
            // nothing is dispatched.
            bool toShow = false;

            int currentProgress = e.CurrentProgress;
            int totalProgress = e.TotalProgress;

            // A total of zero or less gives 0 instead of dividing by zero. 3 of 8 gives 37, since
            // the result is truncated.
            int percentage = totalProgress <= 0 ? 0 : (int)(currentProgress * 100.0 / totalProgress);

            string msg = null;
            switch (e.State)
            {
                case ProgressEventArgs.States.Initial:
                    // Initial discards the computed value, shows 0 and clears the message.
                    percentage = 0;
                    msg = string.Empty;
                    toShow = true;
                    break;
                case ProgressEventArgs.States.Processing:
                    // For example, current 3 of total 8 shows "3/8 videos processed" with a
                    // percentage of 37.
                    msg = String.Format("{0}/{1} videos processed", currentProgress, totalProgress);
                    toShow = true;
                    break;
                case ProgressEventArgs.States.Completed:
                    // Completed keeps the computed percentage rather than forcing 100. So 8 of 8
                    // gives 100, but a smaller count would show less.
                    msg = "sync completed";
                    toShow = true;
                    break;
            }

            if (toShow)
            {
                // The percentage and message are computed before dispatch and captured, so the
                // action applies exactly this event's values.
                DispatchUtil.Dispatch(() =>
                {
                    this.viewModel.Percentage = percentage;
                    this.viewModel.Message = msg;
                });
            }
        }

        private void searchProgress_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (viewModel != null)
            {
                try
                {
                    FileSearchProgress progInfo = (FileSearchProgress)sender;

                    if (e.PropertyName == "LastResult")
                    {
                        this.UpdateSearchProgressByLastResult(progInfo);
                    }
                    else if (e.PropertyName == "SearchState")
                    {
                        this.UpdateSearchProgressBySearchState(progInfo);
                    }
                }
                catch { }
            }
        }

        private void UpdateSearchProgressByLastResult(FileSearchProgress searchProgress)
        {
            RepositoryFileInfo lastResult = searchProgress.LastResult;
            if (lastResult != null)
            {
                int recordNo = 0;
                int.TryParse(Path.GetFileNameWithoutExtension(lastResult.FilePath), out recordNo);
                if (recordNo <= 0)
                {
                    return;
                }

                ILibraryInfoManager lm = this.GetService<ILibraryInfoManager>();
                int recordId = lm.GetRecordId(recordNo);
                if (recordId <= 0)
                {
                    return;
                }

                IEnumerable<int> recordIds = lm.GetRecordIds();
                int processedRecordIdCount = recordIds.Where(i => i <= recordId).Count() - 1;

                DispatchUtil.Dispatch(() =>
                {
                    int intTotal = recordIds.Count();
                    int intProcessed = processedRecordIdCount;
                    int percentage = (int)(processedRecordIdCount * 100.0 / intTotal);

                    this.viewModel.Percentage = percentage;
                    this.viewModel.Message = String.Format("{0}/{1} videos processed", intProcessed, intTotal);
                });
            }
        }

        private void UpdateSearchProgressBySearchState(FileSearchProgress searchProgress)
        {
            bool toShow = false;
            int percentage = 0;
            string msg = null;
            switch (searchProgress.SearchState)
            {
                case FileSearchStates.Preparing:
                    percentage = 0;
                    msg = string.Empty;
                    toShow = true;
                    break;
                case FileSearchStates.Searching:
                    percentage = 0;
                    msg = string.Empty;
                    toShow = true;
                    break;
                case FileSearchStates.Completed:
                    percentage = 100;
                    msg = "sync completed";
                    toShow = true;
                    break;
                case FileSearchStates.Canceled:
                    break;
                case FileSearchStates.Aborted:
                    break;
            }

            if (toShow)
            {
                DispatchUtil.Dispatch(() =>
                {
                    this.viewModel.Percentage = percentage;
                    this.viewModel.Message = msg;
                });
            }
        }
    }
}
